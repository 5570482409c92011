Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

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
    ''' A station's settings kept in the key vault, reached with the station's key: the secret
    ''' named by the key holds its <see cref="AzureSettings"/> as JSON, and "key-name" secrets are
    ''' the station's own versions of the shared secrets.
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
        ' Carries the token of the sign-in once connected.
        Private Shared _Vault As HttpClient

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

        ''' <summary>
        ''' Signs in to the key vault that the application's settings name and reads the station's
        ''' settings into <see cref="CurrentSettings"/> (the program always asks for them).
        ''' </summary>
        Public Shared Async Function ConnectToAzureAsync(readSettings As Boolean, profileName As String, tenantId As String, appId As String, password As String, silentMode As Boolean) As Task(Of BooleanResult)
            Dim vaultAddress As String = Global.GaldeLio.My.Settings.AzureVaultEndPoint
            Try
                _Vault = New HttpClient With {.BaseAddress = New Uri(vaultAddress.TrimEnd("/"c) & "/")}
                Dim signIn As String = JsonConvert.SerializeObject(New With {tenantId, appId, password})
                Using response As HttpResponseMessage = Await _Vault.PostAsync("token", New StringContent(signIn, Encoding.UTF8, "application/json"))
                    If Not response.IsSuccessStatusCode Then Return New BooleanResult($"The key vault at {vaultAddress} refused the sign-in of app '{appId}' in tenant '{tenantId}'")
                    Dim token As String = JObject.Parse(Await response.Content.ReadAsStringAsync()).Value(Of String)("access_token")
                    _Vault.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", token)
                End Using

                Dim settings As StringResult = Await ReadSecretAsync(_StationKey)
                If Not settings.IsSuccess Then Return New BooleanResult($"The key vault holds no settings for station '{_StationKey}'")
                CurrentSettings = JsonConvert.DeserializeObject(Of AzureSettings)(settings.Result)
                IsConnected = True
                Return New BooleanResult(True)
            Catch ex As Exception When TypeOf ex Is HttpRequestException OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is UriFormatException
                Return New BooleanResult(ReportError($"connecting to the key vault at {vaultAddress}", ex, silentMode), ex)
            End Try
        End Function

        ''' <summary>
        ''' The station's own version of a secret (named "key-secretName").
        ''' </summary>
        Public Shared Function ReadStationSecretAsync(secretName As String) As Task(Of StringResult)
            Return ReadSecretAsync($"{_StationKey}-{secretName}")
        End Function

        ''' <summary>
        ''' A secret of the key vault; fails when the vault holds none of that name.
        ''' </summary>
        Public Shared Async Function ReadSecretAsync(secretName As String) As Task(Of StringResult)
            If _Vault Is Nothing Then Return New StringResult With {.FailMessage = "Not connected to the key vault"}
            Using response As HttpResponseMessage = Await _Vault.GetAsync("secrets/" & Uri.EscapeDataString(secretName))
                If Not response.IsSuccessStatusCode Then Return New StringResult With {.FailMessage = $"The key vault holds no secret '{secretName}' ({CInt(response.StatusCode)})"}
                Return New StringResult(JObject.Parse(Await response.Content.ReadAsStringAsync()).Value(Of String)("value"))
            End Using
        End Function

    End Class

    ''' <summary>
    ''' The sign-in values of the key vault, from the application's settings.
    ''' </summary>
    Public Module AzureVault

        Public Function GetVaultTenantId() As String
            Return Global.GaldeLio.My.Settings.AzureTenantId
        End Function

        Public Function GetVaultAppId() As String
            Return Global.GaldeLio.My.Settings.AzureAppId
        End Function

        Public Function GetVaultPassword() As String
            Return Global.GaldeLio.My.Settings.AzurePassword
        End Function

    End Module

    ''' <summary>
    ''' Sends the messages between the applications of a station through the topics of the
    ''' service bus at <see cref="EndPoint"/>; <see cref="ClientName"/> names this one's
    ''' subscriptions and goes with its messages.
    ''' </summary>
    Public Class AzureMessagingProvider : Implements IDisposable

        Public ReadOnly Property EndPoint As String
        Public ReadOnly Property ClientName As String
        Private _Client As HttpClient
        ' Sends that callers may not have awaited (event handlers), awaited on disconnecting.
        Private ReadOnly _Sending As New List(Of Task)

        Public Sub New(endPoint As String, clientName As String)
            Me.EndPoint = endPoint
            Me.ClientName = clientName
        End Sub

        Public Function CreateServiceClient() As BooleanResult
            Dim address As Uri = Nothing
            If Not Uri.TryCreate(If(EndPoint, "").TrimEnd("/"c) & "/", UriKind.Absolute, address) Then Return New BooleanResult($"The service bus address '{EndPoint}' is not an address")
            _Client = New HttpClient With {.BaseAddress = address}
            Return New BooleanResult(True)
        End Function

        ''' <summary>
        ''' The topic's name on the service bus, e.g. "StationId-1".
        ''' </summary>
        Private Shared Function TopicName(topic As MyriadCore6.ServiceMessaging.TopicStructure) As String
            Return Uri.EscapeDataString($"{topic.Topic}-{topic.TopicReference}")
        End Function

        ''' <summary>
        ''' Subscribes this client to the topics. The program only makes itself known to them:
        ''' its callers pass no handler, and it receives no messages.
        ''' </summary>
        Public Async Function AddTopicAsync(handler As Object, topics As List(Of MyriadCore6.ServiceMessaging.TopicStructure)) As Task(Of BooleanResult)
            If _Client Is Nothing Then Return New BooleanResult("No service bus client was created")
            Try
                For Each topic In topics
                    Using response As HttpResponseMessage = Await _Client.PutAsync($"topics/{TopicName(topic)}/subscriptions/{Uri.EscapeDataString(ClientName)}", New StringContent(""))
                        response.EnsureSuccessStatusCode()
                    End Using
                Next
                Return New BooleanResult(True)
            Catch ex As HttpRequestException
                Return New BooleanResult(ReportError("subscribing to a topic", ex), ex)
            End Try
        End Function

        ''' <summary>
        ''' Posts the message (as JSON, with its type and sender) to the topic. A message that
        ''' can't be sent is reported, not thrown: it must not stop the work that sent it.
        ''' </summary>
        Public Function SendTopicMessageAsync(topic As MyriadCore6.ServiceMessaging.TopicStructure, message As Object) As Task
            Dim sending As Task = PostMessageAsync(TopicName(topic), message)
            SyncLock _Sending
                _Sending.Add(sending)
            End SyncLock
            Return sending
        End Function

        Private Async Function PostMessageAsync(topicName As String, message As Object) As Task
            Try
                If _Client Is Nothing Then Throw New InvalidOperationException("No service bus client was created")
                Dim body As String = JsonConvert.SerializeObject(New With {.Label = message.GetType.Name, .From = ClientName, .Body = message})
                Using response As HttpResponseMessage = Await _Client.PostAsync($"topics/{topicName}/messages", New StringContent(body, Encoding.UTF8, "application/json"))
                    response.EnsureSuccessStatusCode()
                End Using
            Catch ex As Exception
                ReportError($"sending a message to the topic {topicName}", ex)
            End Try
        End Function

        ''' <summary>
        ''' Waits for the messages still being sent.
        ''' </summary>
        Public Function DisconnectAsync() As Task
            SyncLock _Sending
                Return Task.WhenAll(_Sending.ToArray)
            End SyncLock
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _Client?.Dispose()
            _Client = Nothing
        End Sub

    End Class

End Namespace
