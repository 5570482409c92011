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
        Public Property Version As Integer
    End Class

    ''' <summary>
    ''' The databases on a server and what kind each one is.
    ''' </summary>
    Public NotInheritable Class Databases

        Public Shared Function CheckDatabaseExists(connectionString As String, databaseName As String, silentMode As Boolean) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Shared Function ReadAllDatabaseDescriptions(connectionString As String, databaseType As DatabaseDescription.DatabaseTypeEnum, minimumVersion As Integer, silentMode As Boolean) As List(Of DatabaseDescription)
            Throw New NotImplementedException()
        End Function

        Public Shared Function ReadDatabaseDescriptions(connection As SqlConnection, databaseType As DatabaseDescription.DatabaseTypeEnum?, silentMode As Boolean) As List(Of DatabaseDescription)
            Throw New NotImplementedException()
        End Function

    End Class

    Public NotInheritable Class DatabaseMethods

        Public Shared Function ExecuteReaderRetryAsync(command As SqlCommand, retries As Integer, delayMilliseconds As Integer) As Task(Of SqlDataReader)
            Throw New NotImplementedException()
        End Function

    End Class

    Public NotInheritable Class DbCoreShared
        Public Shared Property DebugConfig As DebugConfig

        Public Shared Sub SetDebugMode(config As DebugConfig)
            DebugConfig = config
        End Sub

        Public Shared Function WriteDatabaseSettingsAsync(database As MyriadDatabase, settings As DatabaseSettings) As Task
            Throw New NotImplementedException()
        End Function

        Public Shared Function RunDatabaseMaintenanceOnConnectionAsync(connection As SqlConnection, minimumPages As Integer?, rebuildPercentage As Integer?, reorganisePercentage As Integer?) As Task(Of StringResult)
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
