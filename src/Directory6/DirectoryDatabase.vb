Imports GaldeLio.MyriadDatabaseCore6

Namespace Directory6

    ''' <summary>
    ''' The security database: users, settings and the event log shared by every application.
    ''' </summary>
    Public Class DirectoryDatabase

        Public Enum LoadSettingsResultEnum
            Loaded
            LocationNotSet
            Failed
        End Enum

        Public Const DefaultDatabaseName As String = "PlayoutSecurity"

        Public ReadOnly Property ProductInfo As ProductInfo
        Public Property SqlConnectionSettings As SqlConnectionSettings
        Public Property DatabaseName As String = DefaultDatabaseName
        Public Property DirectorySettings As New DirectorySettings
        Public Property CurrentUser As MyriadUser

        Public Sub New(productInfo As ProductInfo)
            Me.ProductInfo = productInfo
        End Sub

        Public Function LoadProfile(profileName As String, silentMode As Boolean) As LoadSettingsResultEnum
            Throw New NotImplementedException()
        End Function

        Public Sub SaveProfile(silentMode As Boolean)
            Throw New NotImplementedException()
        End Sub

        Public Function OpenDefaultDatabaseAsync(readSettings As Boolean, silentMode As Boolean) As Task(Of Boolean)
            Throw New NotImplementedException()
        End Function

        Public Function LogApplicationLoadedAsync(info As ApplicationServices.AssemblyInfo, isLocal As Boolean) As Task
            Throw New NotImplementedException()
        End Function

        Public Function AddEventAsync(eventItem As EventItem) As Task
            Throw New NotImplementedException()
        End Function

        Public Sub WriteSettings(settings As DirectorySettings)
            Throw New NotImplementedException()
        End Sub

        Public Function CloseDatabaseAsync(silentMode As Boolean) As Task
            Throw New NotImplementedException()
        End Function

        Public Function RunHouseKeepingAsync() As Task(Of BooleanResult)
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
