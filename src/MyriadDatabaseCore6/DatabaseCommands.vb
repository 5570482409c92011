Imports System.Data.SqlClient

Namespace MyriadDatabaseCore6

    ''' <summary>
    ''' Shorthands for the project's own SQL: every value goes in as a parameter, given as
    ''' name/value pairs ("@name", value, ...); Nothing becomes NULL.
    ''' </summary>
    Friend Module DatabaseCommands

        ''' <summary>
        ''' Makes the command on the given connection without opening it, so the caller must pass an
        ''' open connection; the helpers below dispose each command they make.
        ''' </summary>
        Friend Function NewCommand(connection As SqlConnection, sql As String, parameters As Object()) As SqlCommand
            Dim command As New SqlCommand(sql, connection)
            ' Walks the array in name/value steps: with 5 entries i takes 0 and 2, so the fifth
            ' entry, a name with no value, is never added; an empty array gives no parameters.
            For i As Integer = 0 To parameters.Length - 2 Step 2
                command.Parameters.AddWithValue(CStr(parameters(i)), If(parameters(i + 1), DBNull.Value))
            Next
            Return command
        End Function

        Friend Async Function ExecuteAsync(connection As SqlConnection, sql As String, ParamArray parameters As Object()) As Task(Of Integer)
            Using command As SqlCommand = NewCommand(connection, sql, parameters)
                Return Await command.ExecuteNonQueryAsync()
            End Using
        End Function

        Friend Async Function ScalarAsync(connection As SqlConnection, sql As String, ParamArray parameters As Object()) As Task(Of Object)
            Using command As SqlCommand = NewCommand(connection, sql, parameters)
                Dim value As Object = Await command.ExecuteScalarAsync()
                ' ExecuteScalarAsync gives the first column of the first row, Nothing when there
                ' is no row and DBNull for a NULL; both come back as Nothing here, so a caller
                ' can't tell them apart.
                Return If(IsDBNull(value), Nothing, value)
            End Using
        End Function

        ''' <summary>
        ''' Reads every row of the query, each turned into a T by read.
        ''' </summary>
        Friend Async Function ReadAsync(Of T)(connection As SqlConnection, sql As String, read As Func(Of SqlDataReader, T), ParamArray parameters As Object()) As Task(Of List(Of T))
            Dim rows As New List(Of T)
            Using command As SqlCommand = NewCommand(connection, sql, parameters)
                Using reader As SqlDataReader = Await command.ExecuteReaderAsync()
                    While Await reader.ReadAsync()
                        rows.Add(read(reader))
                    End While
                End Using
            End Using
            ' An empty list, not Nothing, when the query returns no rows.
            Return rows
        End Function

    End Module

End Namespace
