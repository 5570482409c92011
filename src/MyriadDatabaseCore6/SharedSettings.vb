Imports System.Data.SqlClient

Namespace MyriadDatabaseCore6

    ''' <summary>
    ''' How to reach the SQL server: a connection string whose Initial Catalog is replaced by the
    ''' database that each connection is for.
    ''' </summary>
    Public Class SqlConnectionSettings
        Public Property ConnectionString As String

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        ''' <summary>
        ''' An open connection to the named database on this server.
        ''' </summary>
        Public Function GetDatabaseConnection(databaseName As String, silentMode As Boolean) As SqlConnection
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class FileLocationsClass
        Public Property SqlConnectionSettings As New SqlConnectionSettings
        Public Property Logs As String
        Public Property UseCustomDirectoryName As Boolean
        Public Property CustomDirectoryName As String = ""
    End Class

    Public Class ProfileDescription
        <Flags>
        Public Enum LocationTypeFlags
            Local = 1
            Azure = 2
            All = Local Or Azure
        End Enum

        Public Property ProfileName As String
        Public Property LocationType As LocationTypeFlags = LocationTypeFlags.Local
    End Class

    Public NotInheritable Class Profiles
        Public Shared Function IsMultiProfilesEnabled() As Boolean
            Throw New NotImplementedException()
        End Function

        Public Shared Function ReadAllProfiles(locationTypes As ProfileDescription.LocationTypeFlags) As List(Of ProfileDescription)
            Throw New NotImplementedException()
        End Function
    End Class

    ''' <summary>
    ''' The settings of one profile that every application on this computer shares.
    ''' </summary>
    Public Class SharedSettings

        Public Enum LoadSettingsResultEnum
            Loaded
            LoadedUsingDefaults
            NotFound
            Failed
        End Enum

        <Flags>
        Public Enum LoadProfileReportingLevelFlags
            None = 0
            Errors = 1
            Warnings = 2
            All = Errors Or Warnings
        End Enum

        Public Property ProfileName As String
        Public Property LocationId As Integer
        Public Property FileLocations As New FileLocationsClass

        Public Function LoadProfile(profileName As String, readOnlyMode As Boolean, reporting As LoadProfileReportingLevelFlags) As LoadSettingsResultEnum
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
