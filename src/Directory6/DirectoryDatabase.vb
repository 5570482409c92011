Imports System.Data.SqlClient
Imports GaldeLio.MyriadDatabaseCore6

Namespace Directory6

    ''' <summary>
    ''' The security database: users, settings and the event log shared by every application.
    ''' </summary>
    Partial Public Class DirectoryDatabase

        ''' <summary>
        ''' Loaded means a connection string was found. LocationNotSet means the profile loaded but
        ''' its connection string is blank. Failed means the profile itself could not be loaded.
        ''' </summary>
        Public Enum LoadSettingsResultEnum
            Loaded
            LocationNotSet
            Failed
        End Enum

        ''' <summary>
        ''' SaveProfile compares DatabaseName with this to decide whether a custom name is stored.
        ''' </summary>
        Public Const DefaultDatabaseName As String = "PlayoutSecurity"

        Public ReadOnly Property ProductInfo As ProductInfo
        Public Property SqlConnectionSettings As SqlConnectionSettings
        Public Property DatabaseName As String = DefaultDatabaseName
        Public Property DirectorySettings As New DirectorySettings
        Public Property CurrentUser As MyriadUser
        ''' <summary>
        ''' Set by LoadProfile and read by SaveProfile, so LoadProfile must run first for a save to
        ''' reach the same profile.
        ''' </summary>
        Private _ProfileName As String

        Public Sub New(productInfo As ProductInfo)
            Me.ProductInfo = productInfo
        End Sub

        ''' <summary>
        ''' Each operation opens its own connection from the current settings, so changes made by
        ''' LoadProfile apply to the next call.
        ''' </summary>
        Friend Function OpenConnection() As SqlConnection
            Return SqlConnectionSettings.GetDatabaseConnection(DatabaseName, True)
        End Function

        ''' <summary>
        ''' Takes where the security database is from the profile's shared settings.
        ''' </summary>
        Public Function LoadProfile(profileName As String, silentMode As Boolean) As LoadSettingsResultEnum
            ' The name is kept even when loading fails, so a later SaveProfile still writes to
            ' this profile.
            _ProfileName = profileName
            Dim settings As New SharedSettings
            Select Case settings.LoadProfile(profileName, True, If(silentMode, SharedSettings.LoadProfileReportingLevelFlags.None, SharedSettings.LoadProfileReportingLevelFlags.Errors))
                Case SharedSettings.LoadSettingsResultEnum.Loaded, SharedSettings.LoadSettingsResultEnum.LoadedUsingDefaults
                    ' Returning here leaves SqlConnectionSettings and DatabaseName unchanged.
                    If String.IsNullOrWhiteSpace(settings.FileLocations.SqlConnectionSettings.ConnectionString) Then Return LoadSettingsResultEnum.LocationNotSet
                    SqlConnectionSettings = New SqlConnectionSettings(settings.FileLocations.SqlConnectionSettings.ConnectionString)
                    ' The custom name is taken only when the flag is set and the name is
                    ' non-empty. Otherwise DatabaseName keeps whatever it already held.
                    If settings.FileLocations.UseCustomDirectoryName AndAlso settings.FileLocations.CustomDirectoryName > "" Then DatabaseName = settings.FileLocations.CustomDirectoryName
                    Return LoadSettingsResultEnum.Loaded
                Case Else
                    Return LoadSettingsResultEnum.Failed
            End Select
        End Function

        ''' <summary>
        ''' Writes where the security database is back into the profile's shared settings.
        ''' </summary>
        Public Sub SaveProfile(silentMode As Boolean)
            Dim settings As New SharedSettings
            ' The profile is read first, so the settings this method does not touch are written
            ' back as they were.
            settings.LoadProfile(_ProfileName, False, SharedSettings.LoadProfileReportingLevelFlags.None)
            settings.FileLocations.SqlConnectionSettings = SqlConnectionSettings
            ' This mirrors LoadProfile: the default name is saved as "not custom" with an empty
            ' name, and any other name is saved with the flag set.
            settings.FileLocations.UseCustomDirectoryName = DatabaseName <> DefaultDatabaseName
            settings.FileLocations.CustomDirectoryName = If(DatabaseName <> DefaultDatabaseName, DatabaseName, "")
            settings.SaveProfile()
        End Sub

        ''' <summary>
        ''' Opens the security database: it must be there and be a security database. Its settings
        ''' are read (every caller asks for them).
        ''' </summary>
        Public Async Function OpenDefaultDatabaseAsync(readSettings As Boolean, silentMode As Boolean) As Task(Of Boolean)
            Using connection As SqlConnection = OpenConnection()
                ' Only the first description read decides whether this database is of the security
                ' type.
                Dim description As DatabaseDescription = Databases.ReadDatabaseDescriptions(connection, Nothing, silentMode).FirstOrDefault
                If description?.DatabaseType <> DatabaseDescription.DatabaseTypeEnum.Security Then Return False
                Dim value As Object = Await ScalarAsync(connection, "SELECT Value FROM Settings WHERE Name = @name", "@name", NameOf(DirectorySettings.StoreReplicationInformation))
                ' A missing row gives Nothing, which does not equal "True", so the setting reads
                ' as False. WriteSettings stores Boolean.ToString, which round-trips through this
                ' test.
                DirectorySettings.StoreReplicationInformation = CStr(value) = Boolean.TrueString
            End Using
            Return True
        End Function

        Public Function LogApplicationLoadedAsync(info As ApplicationServices.AssemblyInfo, isLocal As Boolean) As Task
            ' The result reads "Title vVersion loaded on MACHINE", with " (Azure)" appended when
            ' isLocal is False.
            Dim description As String = $"{info.Title} v{info.Version} loaded on {Environment.MachineName}{If(isLocal, "", " (Azure)")}"
            Return AddEventAsync(New EventItem(DirectoryEventTypeIds.ApplicationLoaded, DirectoryEventGroupIds.General, description, DirectoryEventStatusEnum.Success))
        End Function

        Public Async Function AddEventAsync(eventItem As EventItem) As Task
            Using connection As SqlConnection = OpenConnection()
                ' The machine and application names come from this process, not from the event
                ' item.
                Await ExecuteAsync(connection, "INSERT INTO Events (EventDateUtc, EventTypeId, EventGroupId, Description, Status, IsSystemEvent, MachineName, ApplicationName) VALUES (@date, @type, @group, @description, @status, @system, @machine, @application)",
                                   "@date", eventItem.EventDateUtc, "@type", eventItem.EventTypeId, "@group", eventItem.EventGroupId, "@description", eventItem.Description,
                                   "@status", CInt(eventItem.Status), "@system", eventItem.IsSystemEvent, "@machine", Environment.MachineName, "@application", ProductInfo.ApplicationName)
            End Using
        End Function

        Public Sub WriteSettings(settings As DirectorySettings)
            Using connection As SqlConnection = OpenConnection()
                ' Deleting and then inserting in one batch keeps one row per setting name.
                ' GetResult blocks until the write completes.
                ExecuteAsync(connection, "DELETE FROM Settings WHERE Name = @name; INSERT INTO Settings (Name, Value) VALUES (@name, @value)",
                             "@name", NameOf(DirectorySettings.StoreReplicationInformation), "@value", settings.StoreReplicationInformation.ToString).GetAwaiter.GetResult()
            End Using
            ' The cached settings are replaced only after the write returns without throwing.
            DirectorySettings = settings
        End Sub

        ''' <summary>
        ''' Each operation opens and closes its own connection, so only the user is let go.
        ''' </summary>
        Public Function CloseDatabaseAsync(silentMode As Boolean) As Task
            ' No connection is held between calls, so clearing the user is all that remains to do.
            CurrentUser = Nothing
            Return Task.CompletedTask
        End Function

    End Class

End Namespace
