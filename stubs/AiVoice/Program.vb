' AI voice service stand-in for the project's tests and runs (a stand-in, not the real service):
' writes a spoken link's words from what it is sent and speaks them with espeak-ng, as plain
' HTTP+JSON on 127.0.0.1.
'   POST /voicelink {"station":..,"previous":{"title","artist"} or null,"next":{"title","artist"} or null}
'     -> {"text": the words, "audio": the words spoken, a WAV file in base64}; 500 when espeak-ng fails
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

Module Program

    Function Main(args As String()) As Integer
        If args.Length <> 2 OrElse args(0) <> "--port" Then
            Console.Error.WriteLine("usage: AiVoice.exe --port 14350")
            Return 2
        End If
        Dim listener As New HttpListener
        listener.Prefixes.Add($"http://127.0.0.1:{args(1)}/")
        listener.Start()
        Console.WriteLine($"listening on 127.0.0.1:{args(1)}")
        ' One request at a time: the program asks for one link after another.
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim status = 200, answer As String = ""
            Try
                If context.Request.HttpMethod = "POST" AndAlso context.Request.Url.AbsolutePath = "/voicelink" Then
                    Dim text = Words(JObject.Parse(New StreamReader(context.Request.InputStream, Encoding.UTF8).ReadToEnd()))
                    answer = New JObject From {{"text", text}, {"audio", Convert.ToBase64String(Speak(text))}}.ToString
                Else
                    status = 404
                End If
            Catch ex As Exception
                status = 500
                answer = New JObject From {{"error", ex.Message}}.ToString
            End Try
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(answer)
            context.Response.StatusCode = status
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Function

    ''' <summary>
    ''' What a presenter says between two songs: the one that played, the station, the one to come.
    ''' </summary>
    Private Function Words(request As JObject) As String
        Dim previous = Describe(request("previous")), [next] = Describe(request("next"))
        Return If(previous > "", $"That was {previous}. ", "") & $"You're listening to {request("station")}." & If([next] > "", $" Coming up next, {[next]}.", "")
    End Function

    Private Function Describe(item As JToken) As String
        If item Is Nothing OrElse item.Type = JTokenType.Null Then Return ""
        Return If(CStr(item("artist")) > "", $"{item("title")} by {item("artist")}", CStr(item("title")))
    End Function

    Private Function Speak(text As String) As Byte()
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".wav")
        Dim info As New ProcessStartInfo("espeak-ng", $"-w ""{file}"" --stdin") With {.UseShellExecute = False, .RedirectStandardInput = True}
        Using speaker = Process.Start(info)
            speaker.StandardInput.Write(text)
            speaker.StandardInput.Close()
            speaker.WaitForExit()
            If speaker.ExitCode <> 0 Then Throw New Exception($"espeak-ng failed with exit code {speaker.ExitCode}")
        End Using
        Try
            Return IO.File.ReadAllBytes(file)
        Finally
            IO.File.Delete(file)
        End Try
    End Function

End Module
