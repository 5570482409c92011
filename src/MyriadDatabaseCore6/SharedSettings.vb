Imports System.Data.SqlClient
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace MyriadDatabaseCore6

    ''' <summary>
    ''' How to reach the SQL server: a connection string whose Initial Catalog is replaced by the
    ''' database that each connection is for.
    ''' </summary>
    Public Class SqlConnectionSettings
        Public Property ConnectionString As String = ""

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        ''' <summary>
        ''' An open connection to the named database on this server. The caller disposes it.
        ''' </summary>
        Public Function GetDatabaseConnection(databaseName As String, silentMode As Boolean) As SqlConnection
            Dim builder As New SqlConnectionStringBuilder(ConnectionString) With {.InitialCatalog = databaseName}
            Dim connection As New SqlConnection(builder.ConnectionString)
            connection.Open()
            Return connection
        End Function
    End Class

    Public Class FileLocationsClass
        Public Property SqlConnectionSettings As New SqlConnectionSettings
        Public Property Logs As String = ""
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
    End Class

    ''' <summary>
    ''' The profiles of this computer: one settings file each (Name.json) in the profiles folder of
    ''' the user's application data, and Profiles.json there for what applies to all of them.
    ''' </summary>
    Public NotInheritable Class Profiles

        Private Const MachineSettingsFile As String = "Profiles.json"

        Public Shared ReadOnly Property ProfilesFolder As String
            Get
                Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "GaldeLio", "Profiles")
            End Get
        End Property

        Public Shared Function GetProfileFile(profileName As String) As String
            Return Path.Combine(ProfilesFolder, profileName & ".json")
        End Function

        ''' <summary>
        ''' Whether this computer runs more than one profile (Profiles.json: "MultiProfilesEnabled").
        ''' </summary>
        Public Shared Function IsMultiProfilesEnabled() As Boolean
            Dim file As String = Path.Combine(ProfilesFolder, MachineSettingsFile)
            If Not IO.File.Exists(file) Then Return False
            Return If(JObject.Parse(IO.File.ReadAllText(file)).Value(Of Boolean?)("MultiProfilesEnabled"), False)
        End Function

        ''' <summary>
        ''' The profiles of this computer; all are local (the program asks for all of them).
        ''' </summary>
        Public Shared Function ReadAllProfiles(locationTypes As ProfileDescription.LocationTypeFlags) As List(Of ProfileDescription)
            If Not Directory.Exists(ProfilesFolder) Then Return New List(Of ProfileDescription)
            Return (From file In Directory.GetFiles(ProfilesFolder, "*.json")
                    Where Not Path.GetFileName(file).Equals(MachineSettingsFile, StringComparison.OrdinalIgnoreCase)
                    Order By file
                    Select New ProfileDescription With {.ProfileName = Path.GetFileNameWithoutExtension(file)}).ToList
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

        Public Const DefaultConnectionString As String = "Data Source=127.0.0.1,1433;User ID=sa;Password=;"

        Public Property ProfileName As String
        Public Property LocationId As Integer
        Public Property FileLocations As New FileLocationsClass

        ''' <summary>
        ''' Reads the profile's settings file. Settings it lacks take their defaults (and the result
        ''' says so); a missing or unreadable file fails.
        ''' </summary>
        Public Function LoadProfile(profileName As String, readOnlyMode As Boolean, reporting As LoadProfileReportingLevelFlags) As LoadSettingsResultEnum
            Me.ProfileName = profileName
            Dim file As String = Profiles.GetProfileFile(profileName)
            If Not IO.File.Exists(file) Then
                If reporting.HasFlag(LoadProfileReportingLevelFlags.Errors) Then Console.WriteLine($"Profile settings file '{file}' not found")
                Return LoadSettingsResultEnum.NotFound
            End If
            Try
                JsonConvert.PopulateObject(IO.File.ReadAllText(file), Me)
            Catch ex As Exception When TypeOf ex Is JsonException OrElse TypeOf ex Is IOException
                Dim message As String = ReportError($"reading the profile settings file '{file}'", ex, reporting = LoadProfileReportingLevelFlags.None)
                If reporting.HasFlag(LoadProfileReportingLevelFlags.Errors) Then Console.WriteLine(message)
                Return LoadSettingsResultEnum.Failed
            End Try
            Me.ProfileName = profileName

            Dim result As LoadSettingsResultEnum = LoadSettingsResultEnum.Loaded
            If String.IsNullOrWhiteSpace(FileLocations.SqlConnectionSettings.ConnectionString) Then
                FileLocations.SqlConnectionSettings.ConnectionString = DefaultConnectionString
                result = LoadSettingsResultEnum.LoadedUsingDefaults
            End If
            If String.IsNullOrWhiteSpace(FileLocations.Logs) Then
                FileLocations.Logs = Path.Combine(Profiles.ProfilesFolder, "..", "Logs", profileName)
                result = LoadSettingsResultEnum.LoadedUsingDefaults
            End If
            If result = LoadSettingsResultEnum.LoadedUsingDefaults AndAlso reporting.HasFlag(LoadProfileReportingLevelFlags.Warnings) Then
                Console.WriteLine($"Profile '{profileName}' lacks some settings; their defaults are used")
            End If
            Return result
        End Function

        Public Sub SaveProfile()
            Directory.CreateDirectory(Profiles.ProfilesFolder)
            IO.File.WriteAllText(Profiles.GetProfileFile(ProfileName), JsonConvert.SerializeObject(Me, Formatting.Indented))
        End Sub

    End Class

End Namespace
