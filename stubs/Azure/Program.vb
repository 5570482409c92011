' Azure stand-in for the project's tests and runs (a stand-in, not Azure itself): the key vault's
' sign-in and secrets and the service bus's topics, as plain HTTP+JSON on 127.0.0.1. Everything
' lives in files of its data folder:
'   signin.json                 {"TenantId":..,"AppId":..,"Password":..}: the one app that may sign in
'   secrets/<name>              a secret's value
'   topics/<topic>.messages     the messages posted to a topic, one line each
'   topics/<topic>.subscriptions the subscribers of a topic, one name a line
' Requests:
'   POST /token {"tenantId","appId","password"}   -> {"access_token"}, or 401 for a wrong one
'   GET  /secrets/<name> with "Authorization: Bearer <token>" -> {"value"}, 401 or 404
'   PUT  /topics/<topic>/subscriptions/<name>     records the subscription
'   POST /topics/<topic>/messages                 appends the body as a line
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

Module Program
    Private _Data As String
    Private ReadOnly _Tokens As New HashSet(Of String)

    Function Main(args As String()) As Integer
        Dim options As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For i = 0 To args.Length - 2 Step 2
            options(args(i).TrimStart("-"c)) = args(i + 1)
        Next
        If Not options.ContainsKey("port") OrElse Not options.ContainsKey("data") Then
            Console.Error.WriteLine("usage: Azure.exe --port 14340 --data <folder>")
            Return 2
        End If
        _Data = options("data")
        Directory.CreateDirectory(Path.Combine(_Data, "secrets"))
        Directory.CreateDirectory(Path.Combine(_Data, "topics"))
        Dim listener As New HttpListener
        listener.Prefixes.Add($"http://127.0.0.1:{options("port")}/")
        listener.Start()
        Console.WriteLine($"listening on 127.0.0.1:{options("port")}")
        ' One request at a time: the program's few requests need no more, and the files need no locks.
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim status As Integer, answer As String = ""
            Try
                status = Handle(context.Request, answer)
            Catch ex As Exception
                status = 400
                answer = New JObject From {{"error", ex.Message}}.ToString
            End Try
            Try
                context.Response.StatusCode = status
                Dim bytes As Byte() = Encoding.UTF8.GetBytes(answer)
                context.Response.ContentType = "application/json"
                context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                context.Response.Close()
            Catch ex As ObjectDisposedException
                'the listener already answered a malformed request itself
            End Try
        Loop
    End Function

    Private Function Handle(request As HttpListenerRequest, ByRef answer As String) As Integer
        Dim body As String = New StreamReader(request.InputStream, Encoding.UTF8).ReadToEnd()
        ' Names become file names, so no segment may climb out of the data folder.
        Dim parts As String() = request.Url.AbsolutePath.Trim("/"c).Split("/"c).Select(Function(p) Path.GetFileName(Uri.UnescapeDataString(p))).ToArray
        Select Case True
            Case request.HttpMethod = "POST" AndAlso parts.Length = 1 AndAlso parts(0) = "token"
                Dim app As JObject = JObject.Parse(File.ReadAllText(Path.Combine(_Data, "signin.json")))
                Dim given As JObject = JObject.Parse(body)
                If CStr(given("tenantId")) <> CStr(app("TenantId")) OrElse CStr(given("appId")) <> CStr(app("AppId")) OrElse CStr(given("password")) <> CStr(app("Password")) Then
                    answer = New JObject From {{"error", "invalid_client"}}.ToString
                    Return 401
                End If
                Dim token As String = Guid.NewGuid.ToString("N")
                _Tokens.Add(token)
                answer = New JObject From {{"access_token", token}, {"token_type", "Bearer"}}.ToString
            Case request.HttpMethod = "GET" AndAlso parts.Length = 2 AndAlso parts(0) = "secrets"
                If Not _Tokens.Contains(If(request.Headers("Authorization"), "").Replace("Bearer ", "")) Then Return 401
                Dim file As String = Path.Combine(_Data, "secrets", parts(1))
                If Not IO.File.Exists(file) Then Return 404
                answer = New JObject From {{"value", IO.File.ReadAllText(file)}}.ToString
            Case request.HttpMethod = "PUT" AndAlso parts.Length = 4 AndAlso parts(0) = "topics" AndAlso parts(2) = "subscriptions"
                Dim file As String = Path.Combine(_Data, "topics", parts(1) & ".subscriptions")
                If Not IO.File.Exists(file) OrElse Not IO.File.ReadAllLines(file).Contains(parts(3)) Then IO.File.AppendAllText(file, parts(3) & vbLf)
            Case request.HttpMethod = "POST" AndAlso parts.Length = 3 AndAlso parts(0) = "topics" AndAlso parts(2) = "messages"
                IO.File.AppendAllText(Path.Combine(_Data, "topics", parts(1) & ".messages"), body.Replace(vbLf, " ") & vbLf)
            Case Else
                Return 404
        End Select
        Return 200
    End Function

End Module
