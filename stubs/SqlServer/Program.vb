' SQL Server stand-in for the project's tests and runs (a stand-in, not the real server): its command line.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading

Module Program
    Private Const Usage As String = "usage: SqlServer.exe serve --port 14330 --data <folder>" & vbLf &
                                    "       SqlServer.exe run --data <folder> --database <name> --file <script.sql>"

    Function Main(args As String()) As Integer
        Dim options As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For i = 1 To args.Length - 2 Step 2
            options(args(i).TrimStart("-"c)) = args(i + 1)
        Next
        If args.Length = 0 OrElse Not options.ContainsKey("data") Then
            Console.Error.WriteLine(Usage)
            Return 2
        End If
        Directory.CreateDirectory(options("data"))
        If args(0) = "serve" AndAlso options.ContainsKey("port") Then
            Return Serve(CInt(options("port")), options("data"))
        ElseIf args(0) = "run" AndAlso options.ContainsKey("database") AndAlso options.ContainsKey("file") Then
            Return RunScript(options("data"), options("database"), options("file"))
        End If
        Console.Error.WriteLine(Usage)
        Return 2
    End Function

    ' Serves on 127.0.0.1 until killed, each connection on its own thread. Port 0 takes a free port; the line says which.
    Private Function Serve(port As Integer, data As String) As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine($"listening on 127.0.0.1:{CType(listener.LocalEndpoint, IPEndPoint).Port}")
        Do
            Dim connection As New TdsConnection(listener.AcceptTcpClient(), data)
            Dim thread As New Thread(AddressOf connection.Run) With {.IsBackground = True}
            thread.Start()
        Loop
    End Function

    ' Like sqlcmd: batches split on lines that are just GO; the first failing batch stops the script.
    Private Function RunScript(data As String, database As String, file As String) As Integer
        Try
            Using session As New Session(data, database, True)
                Dim batches = Regex.Split(IO.File.ReadAllText(file), "^[ \t]*GO[ \t]*\r?$", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                For i = 0 To batches.Length - 1
                    Try
                        session.Execute(batches(i), Nothing, New List(Of ResultSet))
                    Catch ex As SqlError
                        Console.Error.WriteLine($"{file}: batch {i + 1}: {ex.Message}")
                        Return 1
                    End Try
                Next
            End Using
        Catch ex As Exception When TypeOf ex Is SqlError OrElse TypeOf ex Is IOException
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
        Return 0
    End Function
End Module
