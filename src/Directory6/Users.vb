Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Text
Imports GaldeLio.MyriadDatabaseCore6

Namespace Directory6

    Partial Public Class DirectoryDatabase

        ''' <summary>
        ''' How a password is kept in the Users table: the SHA-256 of its UTF-8 bytes as lower-case
        ''' hex, so the table never holds the password itself.
        ''' </summary>
        Public Shared Function HashPassword(password As String) As String
            Using sha As SHA256 = SHA256.Create()
                Return String.Concat(sha.ComputeHash(Encoding.UTF8.GetBytes(If(password, ""))).Select(Function(b) b.ToString("x2")))
            End Using
        End Function

        ''' <summary>
        ''' A user from a row of Username, CanSyncRead, CanSyncWrite (and Password, its hash).
        ''' </summary>
        Private Shared Function ReadUserRow(r As SqlDataReader) As MyriadUser
            Dim user As New MyriadUser With {.Username = r.GetString(0), .PasswordHash = If(r.FieldCount > 3, r.GetString(3), Nothing)}
            user.MyriadPermissions.General.CanSyncRead = r.GetBoolean(1)
            user.MyriadPermissions.General.CanSyncWrite = r.GetBoolean(2)
            Return user
        End Function

        ''' <summary>
        ''' The user with that name and password, with their permissions; Nothing when none matches.
        ''' </summary>
        Public Async Function ReadUserAsync(username As String, password As String) As Task(Of MyriadUser)
            Using connection As SqlConnection = OpenConnection()
                Return (Await ReadAsync(connection, "SELECT Username, CanSyncRead, CanSyncWrite FROM Users WHERE Username = @name AND Password = @password",
                                        AddressOf ReadUserRow, "@name", username, "@password", HashPassword(password))).FirstOrDefault
            End Using
        End Function

        ''' <summary>
        ''' Every user, each with their password's hash, to be copied to another security database.
        ''' </summary>
        Public Async Function ReadUsersAsync() As Task(Of List(Of MyriadUser))
            Using connection As SqlConnection = OpenConnection()
                Return Await ReadAsync(connection, "SELECT Username, CanSyncRead, CanSyncWrite, Password FROM Users ORDER BY UserId", AddressOf ReadUserRow)
            End Using
        End Function

        ''' <summary>
        ''' Adds the user, or replaces the password and permissions of the user of that name.
        ''' </summary>
        Public Async Function WriteUserAsync(user As MyriadUser) As Task
            Using connection As SqlConnection = OpenConnection()
                Dim values As Object() = {"@name", user.Username, "@password", user.PasswordHash, "@read", user.MyriadPermissions.General.CanSyncRead, "@write", user.MyriadPermissions.General.CanSyncWrite}
                If Await ExecuteAsync(connection, "UPDATE Users SET Password = @password, CanSyncRead = @read, CanSyncWrite = @write WHERE Username = @name", values) = 0 Then
                    Await ExecuteAsync(connection, "INSERT INTO Users (Username, Password, CanSyncRead, CanSyncWrite) VALUES (@name, @password, @read, @write)", values)
                End If
            End Using
        End Function

    End Class

End Namespace
