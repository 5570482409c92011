' Stand-in for the remote playout system's REST service (a stand-in, not that service), on
' 127.0.0.1: ResServer.exe --port 6947 --profile Profile2 --database Playout2. It serves the
' project's own MyriadDatabaseReplicationPartner for the playout database, opened through the
' profile as a stored connection by profile is. Each request carries its login (Basic), checked
' against the profile's security database (reading needs CanSyncRead, Write* CanSyncWrite):
' POST /User, /StationEnablerCodeInfo, or /<partner operation> with its arguments as a JSON array;
' the answer is the result object as JSON. One request at a time.
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Text
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Replication
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module Program
    Private _Partner As MyriadDatabaseReplicationPartner

    Function Main(args As String()) As Integer
        Dim options As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For i = 0 To args.Length - 2 Step 2
            options(args(i).TrimStart("-"c)) = args(i + 1)
        Next
        If Not {"port", "profile", "database"}.All(AddressOf options.ContainsKey) Then
            Console.Error.WriteLine("usage: ResServer.exe --port 6947 --profile <profile> --database <playout database>")
            Return 2
        End If
        Dim settings As New RemoteDatabaseSettings With {.ConnectByProfile = True, .ProfileName = options("profile"), .DatabaseName = options("database")}
        Dim opened = PlayoutCoreShared.PrepareRemoteProfileMyriadDatabasePartnerAsync(settings, New ProductInfo("", "", "ResServer", 0), Nothing, Nothing, Nothing, True).GetAwaiter.GetResult()
        If opened.Result Is Nothing Then
            Console.Error.WriteLine(opened.FailOrExceptionMessage)
            Return 1
        End If
        _Partner = opened.Result
        Dim listener As New HttpListener
        listener.Prefixes.Add($"http://127.0.0.1:{options("port")}/")
        listener.Start()
        Console.WriteLine($"listening on 127.0.0.1:{options("port")}")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim status As Integer = 200, answer As OperationResult
            Try
                answer = Handle(context.Request, status)
            Catch ex As Exception
                status = 500
                answer = New BooleanResult(If(ex.InnerException, ex).Message)
            End Try
            ' The exception itself doesn't travel; its message does.
            answer.FailMessage = answer.FailOrExceptionMessage
            answer.Exception = Nothing
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(answer))
            context.Response.StatusCode = status
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Function

    Private Function Handle(request As HttpListenerRequest, ByRef status As Integer) As OperationResult
        Dim login As String() = Encoding.UTF8.GetString(Convert.FromBase64String(If(request.Headers("Authorization"), "Basic ").Substring(6))).Split({":"c}, 2)
        Dim user As MyriadUser = If(login.Length = 2, _Partner.DirectoryDatabase.ReadUserAsync(login(0), login(1)).GetAwaiter.GetResult(), Nothing)
        Dim name As String = request.Url.AbsolutePath.Trim("/"c)
        If user Is Nothing Then
            status = 401
            Return New BooleanResult("wrong user name or password")
        End If
        Dim permissions As MyriadUser.GeneralPermissions = user.MyriadPermissions.General
        Select Case name
            Case "User"
                Return New ObjectResult(Of MyriadUser)(user)
            Case "StationEnablerCodeInfo"
                Return New ObjectResult(Of StationEnablerCodeInfo)(New StationEnablerCodeInfo With {
                    .CanAnywhereSyncAnything = permissions.CanSyncRead, .CanAnywhereSyncDownload = permissions.CanSyncRead, .CanAnywhereSyncUpload = permissions.CanSyncWrite})
        End Select
        ' Operations naming a file of this computer aren't served.
        Dim method As MethodInfo = GetType(MyriadDatabaseReplicationPartner).GetMethod(name)
        If method Is Nothing OrElse Not GetType(Task).IsAssignableFrom(method.ReturnType) OrElse method.GetParameters.Any(Function(p) p.Name = "fileName") Then
            status = 404
            Return New BooleanResult($"no operation {name}")
        End If
        If Not permissions.CanSyncRead OrElse (name.StartsWith("Write") AndAlso Not permissions.CanSyncWrite) Then
            status = 403
            Return New BooleanResult($"{user.Username} may not {If(permissions.CanSyncRead, "write", "read")}")
        End If
        Dim body As JArray = JArray.Parse(New StreamReader(request.InputStream, Encoding.UTF8).ReadToEnd())
        Dim arguments As Object() = method.GetParameters.Select(Function(p) body(p.Position).ToObject(p.ParameterType)).ToArray
        Dim work As Task = CType(method.Invoke(_Partner, arguments), Task)
        work.Wait()
        Return CType(work.GetType.GetProperty("Result").GetValue(work), OperationResult)
    End Function

End Module
