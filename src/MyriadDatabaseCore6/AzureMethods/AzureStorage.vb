Namespace MyriadDatabaseCore6.AzureMethods

    ''' <summary>
    ''' Debug settings that a station keeps in the key vault as JSON.
    ''' </summary>
    Public Class SimpleAzureAppSettings
        Public Property DebugMode As DebugMode
        Public Property DebugAsynchronousWriteMode As Boolean
        Public Property DebugPath As String
        Public Property LogToConsole As Boolean
    End Class

    ''' <summary>
    ''' A station's settings kept in the key vault, reached with the station's key.
    ''' </summary>
    Public NotInheritable Class AzureStorage

        Public Class DatabasesLocation
            Public Property databaseName As String = ""
        End Class

        Public Class AzureSettings
            Public Property CultureCode As String
            Public Property SharedSettings As SharedSettings
            Public Property DatabasesLocationSettings As New DatabasesLocation
            Public Property RESSettings As String
            Public Property ServiceBusEndPoint As String
        End Class

        Private Shared _StationKey As String

        Public Shared Property CurrentSettings As AzureSettings
        Public Shared Property IsConnected As Boolean

        ''' <summary>
        ''' Takes the station key given on the command line; False when there is none, and the
        ''' program then runs from its local profile.
        ''' </summary>
        Public Shared Function SetStationKey(stationKey As String) As Boolean
            _StationKey = stationKey
            Return Not String.IsNullOrWhiteSpace(stationKey)
        End Function

        Public Shared Function ConnectToAzureAsync(readSettings As Boolean, profileName As String, tenantId As String, appId As String, password As String, silentMode As Boolean) As Task(Of BooleanResult)
            Throw New NotImplementedException()
        End Function

        Public Shared Function ReadStationSecretAsync(secretName As String) As Task(Of StringResult)
            Throw New NotImplementedException()
        End Function

        Public Shared Function ReadSecretAsync(secretName As String) As Task(Of StringResult)
            Throw New NotImplementedException()
        End Function

    End Class

    Public Module AzureVault

        Public Function GetVaultTenantId() As String
            Throw New NotImplementedException()
        End Function

        Public Function GetVaultAppId() As String
            Throw New NotImplementedException()
        End Function

        Public Function GetVaultPassword() As String
            Throw New NotImplementedException()
        End Function

    End Module

    ''' <summary>
    ''' Sends and receives the messages between the applications of a station through topics.
    ''' </summary>
    Public Class AzureMessagingProvider : Implements IDisposable

        Public ReadOnly Property EndPoint As String
        Public ReadOnly Property ClientName As String

        Public Sub New(endPoint As String, clientName As String)
            Me.EndPoint = endPoint
            Me.ClientName = clientName
        End Sub

        Public Function CreateServiceClient() As BooleanResult
            Throw New NotImplementedException()
        End Function

        Public Function AddTopicAsync(handler As Object, topics As List(Of MyriadCore6.ServiceMessaging.TopicStructure)) As Task(Of BooleanResult)
            Throw New NotImplementedException()
        End Function

        Public Function SendTopicMessageAsync(topic As MyriadCore6.ServiceMessaging.TopicStructure, message As Object) As Task
            Throw New NotImplementedException()
        End Function

        Public Function DisconnectAsync() As Task
            Throw New NotImplementedException()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
