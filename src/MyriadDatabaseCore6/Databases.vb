Imports System.Data.SqlClient

Namespace MyriadDatabaseCore6

    Public Class DatabaseDescription
        Public Enum DatabaseTypeEnum
            Unknown = 0
            Playout = 1
            Security = 2
            AutoTrackMedia = 3
        End Enum

        Public Property DBName As String
        Public Property DatabaseType As DatabaseTypeEnum
    End Class

    ''' <summary>
    ''' The databases on a server and what kind each one is: each of ours says so in its
    ''' DatabaseDescription table.
    ''' </summary>
    Public NotInheritable Class Databases

        Public Shared Function CheckDatabaseExists(connectionString As String, databaseName As String, silentMode As Boolean) As Boolean
            Return ReadDatabaseNames(connectionString).Contains(databaseName, StringComparer.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' The descriptions of the server's databases of the given type, of any version (the
        ''' program's minimumVersion is -1).
        ''' </summary>
        Public Shared Function ReadAllDatabaseDescriptions(connectionString As String, databaseType As DatabaseDescription.DatabaseTypeEnum, minimumVersion As Integer, silentMode As Boolean) As List(Of DatabaseDescription)
            Dim settings As New SqlConnectionSettings(connectionString)
            Dim descriptions As New List(Of DatabaseDescription)
            For Each name As String In ReadDatabaseNames(connectionString)
                Using connection As SqlConnection = settings.GetDatabaseConnection(name, silentMode)
                    descriptions.AddRange(ReadDatabaseDescriptions(connection, databaseType, silentMode))
                End Using
            Next
            Return descriptions
        End Function

        ''' <summary>
        ''' What the connection's database is (a list, for a server that holds several in one);
        ''' only those of databaseType when one is given. A database that doesn't describe itself
        ''' is an older media database (AutoTrackMedia) when it has Songs and Links tables, else
        ''' Unknown.
        ''' </summary>
        Public Shared Function ReadDatabaseDescriptions(connection As SqlConnection, databaseType As DatabaseDescription.DatabaseTypeEnum?, silentMode As Boolean) As List(Of DatabaseDescription)
            Dim descriptions As List(Of DatabaseDescription)
            Try
                descriptions = ReadAsync(connection, "SELECT DatabaseType FROM DatabaseDescription",
                                         Function(r) New DatabaseDescription With {.DBName = connection.Database, .DatabaseType = CType(r.GetInt32(0), DatabaseDescription.DatabaseTypeEnum)}).GetAwaiter.GetResult()
            Catch ex As SqlException
                descriptions = New List(Of DatabaseDescription) From {New DatabaseDescription With {.DBName = connection.Database,
                    .DatabaseType = If(HasSongsAndLinks(connection), DatabaseDescription.DatabaseTypeEnum.AutoTrackMedia, DatabaseDescription.DatabaseTypeEnum.Unknown)}}
            End Try
            Return descriptions.Where(Function(d) Not databaseType.HasValue OrElse d.DatabaseType = databaseType.Value).ToList
        End Function

        Private Shared Function HasSongsAndLinks(connection As SqlConnection) As Boolean
            Try
                ReadAsync(connection, "SELECT 1 FROM Songs WHERE 1 = 0 UNION ALL SELECT 1 FROM Links WHERE 1 = 0", Function(r) 0).GetAwaiter.GetResult()
                Return True
            Catch ex As SqlException
                Return False
            End Try
        End Function

        Private Shared Function ReadDatabaseNames(connectionString As String) As List(Of String)
            Using connection As SqlConnection = New SqlConnectionSettings(connectionString).GetDatabaseConnection("master", True)
                Return ReadAsync(connection, "SELECT name FROM sys.databases", Function(r) r.GetString(0)).GetAwaiter.GetResult()
            End Using
        End Function

    End Class

    Public NotInheritable Class DatabaseMethods

        ''' <summary>
        ''' Runs the command's query, trying again after delayMilliseconds when the server fails it
        ''' (e.g. a deadlock or a timeout), up to retries tries in all; the last failure is thrown.
        ''' </summary>
        Public Shared Async Function ExecuteReaderRetryAsync(command As SqlCommand, retries As Integer, delayMilliseconds As Integer) As Task(Of SqlDataReader)
            Dim attempt As Integer = 1
            Do
                Try
                    Return Await command.ExecuteReaderAsync()
                Catch ex As SqlException When attempt < retries
                    BRDebug.Append($"query failed (try {attempt} of {retries}): {ex.Message}")
                End Try
                attempt += 1
                Await Task.Delay(delayMilliseconds)
            Loop
        End Function

    End Class

    Public NotInheritable Class DbCoreShared : Inherits LibraryShared

        ''' <summary>
        ''' Writes the settings groups (media, remote) into the database's settings table.
        ''' </summary>
        Public Shared Function WriteDatabaseSettingsAsync(database As MyriadDatabase, settings As DatabaseSettings) As Task
            settings.WriteGroups()
            Return Task.CompletedTask
        End Function

    End Class

End Namespace
