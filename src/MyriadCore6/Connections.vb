Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports GaldeLio.Directory6

Namespace MyriadCore6.Connections

    ''' <summary>
    ''' What a replication run exchanges, and in which direction when one is forced.
    ''' </summary>
    <Flags>
    Public Enum ReplicationActionsFlags
        None = 0
        AllMedia = 1
        ChangedMedia = 2
        Libraries = 4
        Adverts = 8
        Scheduling = 16
        DownloadStations = 32
        ForceUpload = 64
        ForceDownload = 128
        ReplicateUsersOnHostname = 256
    End Enum

    Public Enum ConnectResultEnum
        <ComponentModel.Description("Not connected")> NotConnected = 0
        <ComponentModel.Description("Connected")> Connected = 1
        <ComponentModel.Description("Login failed")> LoginFailed = 2
        <ComponentModel.Description("Could not reach the remote system")> Unreachable = 3
        <ComponentModel.Description("Cancelled")> Cancelled = 4
    End Enum

    ''' <summary>
    ''' A client of a remote playout system's REST service: HTTP+JSON, the login sent with every
    ''' request (Basic). Requests are POST /&lt;name&gt; with the arguments as a JSON array, answered
    ''' with the result object as JSON (see stubs/ResServer).
    ''' </summary>
    Public Class ResClient

        Public ReadOnly Property ApplicationType As ClientApplicationTypeEnum
        ''' <summary>Log in with the credentials when connecting (else only anonymous requests are made).</summary>
        Public Property AutoLogin As Boolean
        Public Property AuthenticationUsername As String
        Public Property AuthenticationPassword As String
        Private _Http As HttpClient

        Public Sub New(applicationType As ClientApplicationTypeEnum)
            Me.ApplicationType = applicationType
        End Sub

        ''' <summary>
        ''' Connects to the service at address (host:port) and, with AutoLogin, logs in: Connected,
        ''' LoginFailed for a login the remote refuses, Unreachable when nothing answers.
        ''' </summary>
        Public Async Function ConnectAsync(address As String, timeout As TimeSpan, ct As CancellationToken, silentMode As Boolean) As Task(Of EnumResult(Of ConnectResultEnum))
            _Http = New HttpClient With {.BaseAddress = New Uri($"http://{address}/"), .Timeout = timeout}
            If AutoLogin Then
                _Http.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.UTF8.GetBytes($"{AuthenticationUsername}:{AuthenticationPassword}")))
            End If
            Try
                Using response As HttpResponseMessage = Await _Http.PostAsync("User", New StringContent("[]"), ct)
                    Select Case response.StatusCode
                        Case HttpStatusCode.OK
                            Return New EnumResult(Of ConnectResultEnum)(ConnectResultEnum.Connected)
                        Case HttpStatusCode.Unauthorized
                            Return New EnumResult(Of ConnectResultEnum)(ConnectResultEnum.LoginFailed) With {.FailMessage = (Await ReadResultAsync(Of BooleanResult)(response)).FailMessage}
                        Case Else
                            Return New EnumResult(Of ConnectResultEnum)(ConnectResultEnum.NotConnected) With {.FailMessage = $"{CInt(response.StatusCode)} {response.ReasonPhrase}"}
                    End Select
                End Using
            Catch ex As OperationCanceledException When ct.IsCancellationRequested
                Return New EnumResult(Of ConnectResultEnum)(ConnectResultEnum.Cancelled)
            Catch ex As Exception When TypeOf ex Is HttpRequestException OrElse TypeOf ex Is OperationCanceledException OrElse TypeOf ex Is Net.WebException
                Return New EnumResult(Of ConnectResultEnum)(ConnectResultEnum.Unreachable) With {.FailMessage = ReportError($"connecting to {address}", ex, silentMode), .Exception = ex}
            End Try
        End Function

        Private Shared Async Function ReadResultAsync(Of T)(response As HttpResponseMessage) As Task(Of T)
            Return JsonConvert.DeserializeObject(Of T)(Await response.Content.ReadAsStringAsync())
        End Function

        ''' <summary>
        ''' Calls the remote's operation of that name with the arguments; its result, or one that
        ''' fails with the reason when the call can't be made.
        ''' </summary>
        Public Async Function CallAsync(Of T As OperationResult)(name As String, ParamArray args As Object()) As Task(Of T)
            Try
                If _Http Is Nothing Then Throw New InvalidOperationException("not connected")
                Using response As HttpResponseMessage = Await _Http.PostAsync(name, New StringContent(JsonConvert.SerializeObject(args), Encoding.UTF8, "application/json"))
                    Return Await ReadResultAsync(Of T)(response)
                End Using
            Catch ex As Exception
                ' Every result type reads a FailMessage, whatever its constructor.
                Return JsonConvert.DeserializeObject(Of T)(JsonConvert.SerializeObject(New With {.FailMessage = ReportError($"calling {name} on the remote system", ex, True)}))
            End Try
        End Function

        Public Function GetCurrentMyriadUserAsync() As Task(Of ObjectResult(Of MyriadUser))
            Return CallAsync(Of ObjectResult(Of MyriadUser))("User")
        End Function

        Public Function ReadStationEnablerCodeInfoAsync(stationId As Integer) As Task(Of ObjectResult(Of Responses.StationEnablerCodeInfo))
            Return CallAsync(Of ObjectResult(Of Responses.StationEnablerCodeInfo))("StationEnablerCodeInfo", stationId)
        End Function

        ''' <summary>
        ''' Ends the connection; the service keeps no session, so nothing need be sent.
        ''' </summary>
        Public Function DisconnectAsync() As Task
            _Http?.Dispose()
            _Http = Nothing
            Return Task.CompletedTask
        End Function

    End Class

End Namespace

Namespace MyriadCore6.Connections.Responses

    ''' <summary>
    ''' What a hosted station's enabler code allows it to synchronise.
    ''' </summary>
    Public Class StationEnablerCodeInfo
        Public Property CanAnywhereSyncAnything As Boolean
        Public Property CanAnywhereSyncDownload As Boolean
        Public Property CanAnywhereSyncUpload As Boolean
    End Class

End Namespace
