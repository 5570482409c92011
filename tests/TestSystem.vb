Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' A playout system made for one test: its own SQL stand-in (a new server on a free port with an
''' empty data folder), a HOME holding the profile that points at it, the security database and the
''' playout databases asked for, made from the shipped schema scripts.
''' </summary>
Public Class TestSystem : Implements IDisposable

    ''' <summary>
    ''' Found once per test run by walking up from the test assembly's folder to the first folder
    ''' holding "stubs".
    ''' </summary>
    Public Shared ReadOnly RepositoryFolder As String = FindRepositoryFolder()
    Public ReadOnly Property Home As String = ProgramRunner.NewHome()
    Public ReadOnly Property ConnectionString As String
    Private ReadOnly _Server As Process

    ''' <summary>
    ''' Order matters: the server must be listening before the profile points at it and the
    ''' databases are created through it; with no names given, only Playout1 is made.
    ''' </summary>
    Public Sub New(ParamArray playoutDatabases As String())
        Dim port As Integer = FreePort()
        Dim data As String = Path.Combine(Home, "sqldata")
        Directory.CreateDirectory(data)
        ' StartStandIn returns only after the server reports it is listening.
        _Server = StartStandIn("SqlServer", $"serve --port {port} --data ""{data}""")
        ConnectionString = $"Data Source=127.0.0.1,{port};User ID=sa;Password=test;"

        ' Profile1 under this Home is what runs started by Run read to reach the server.
        WriteProfile("Profile1", New With {.FileLocations = New With {.SqlConnectionSettings = New With {.ConnectionString = ConnectionString}}})
        CreateDatabase("PlayoutSecurity", "SecurityDatabase.sql")
        For Each name As String In If(playoutDatabases.Length = 0, {"Playout1"}, playoutDatabases)
            CreateDatabase(name, "PlayoutDatabase.sql")
        Next
    End Sub

    ''' <summary>
    ''' Binding to port 0 lets the OS pick an unused loopback port, which is read and then released
    ''' for the server to take.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>
    ''' Starts the stand-in stubs/name with the arguments (and HOME, when given) and returns it
    ''' once it listens.
    ''' </summary>
    Public Shared Function StartStandIn(name As String, arguments As String, Optional home As String = Nothing) As Process
        ' The stub's net48 build runs under mono with stdout redirected, so its first line can be
        ' read.
        Dim info As New ProcessStartInfo("mono", $"""{Path.Combine(RepositoryFolder, "stubs", name, "bin", "Debug", "net48", name & ".exe")}"" {arguments}") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        ' HOME is set only when given, so the child otherwise inherits the test process's
        ' environment.
        If home IsNot Nothing Then info.EnvironmentVariables("HOME") = home
        Dim server As Process = Process.Start(info)
        ' ReadLine blocks until the stub writes its first line; anything but "listening" fails the
        ' test.
        Assert.StartsWith("listening", server.StandardOutput.ReadLine())
        Return server
    End Function

    Public Shared Sub StopStandIn(server As Process)
        ' Waiting for exit ensures the process has ended before Dispose deletes its data folder.
        If Not server.HasExited Then server.Kill()
        server.WaitForExit()
        server.Dispose()
    End Sub

    Private Shared Function FindRepositoryFolder() As String
        Dim folder As String = Path.GetDirectoryName(GetType(TestSystem).Assembly.Location)
        While Not Directory.Exists(Path.Combine(folder, "stubs"))
            ' Trimming the trailing separator makes GetDirectoryName return the parent, not the
            ' same folder.
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return folder
    End Function

    Public ReadOnly Property ProfilesFolder As String
        Get
            Return Path.Combine(Home, ".config", "GaldeLio", "Profiles")
        End Get
    End Property

    Public Sub WriteProfile(name As String, settings As Object)
        Directory.CreateDirectory(ProfilesFolder)
        File.WriteAllText(Path.Combine(ProfilesFolder, name & ".json"), Newtonsoft.Json.JsonConvert.SerializeObject(settings))
    End Sub

    Public Sub CreateDatabase(name As String, schemaScript As String)
        Execute("master", $"CREATE DATABASE [{name}]")
        Dim script As String = File.ReadAllText(Path.Combine(RepositoryFolder, "src", "Schema", schemaScript))
        ' GO is a batch separator rather than SQL, so the script is split on lines holding only
        ' GO, in any case, and each batch runs on its own.
        For Each batch As String In Text.RegularExpressions.Regex.Split(script, "^\s*GO\s*$", Text.RegularExpressions.RegexOptions.Multiline Or Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' Skips whitespace-only pieces, such as the text after a final GO.
            If batch.Trim > "" Then Execute(name, batch)
        Next
    End Sub

    Private Function Connect(database As String) As SqlConnection
        ' Every call opens a new connection to the named database, and the caller's Using closes
        ' it.
        Dim connection As New SqlConnection(New SqlConnectionStringBuilder(ConnectionString) With {.InitialCatalog = database}.ConnectionString)
        connection.Open()
        Return connection
    End Function

    Private Shared Function NewCommand(connection As SqlConnection, sql As String, parameters As Object()) As SqlCommand
        Dim command As New SqlCommand(sql, connection)
        ' Parameters are read as name, value pairs; Nothing becomes DBNull, so ("@id", 101,
        ' "@title", Nothing) sets @title to NULL.
        For i As Integer = 0 To parameters.Length - 2 Step 2
            command.Parameters.AddWithValue(CStr(parameters(i)), If(parameters(i + 1), DBNull.Value))
        Next
        Return command
    End Function

    ''' <summary>
    ''' Runs SQL with "@name", value parameter pairs.
    ''' </summary>
    Public Sub Execute(database As String, sql As String, ParamArray parameters As Object())
        Using connection = Connect(database), command = NewCommand(connection, sql, parameters)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The rows of a query, each an array of its column values (NULL as Nothing).
    ''' </summary>
    Public Function Query(database As String, sql As String, ParamArray parameters As Object()) As List(Of Object())
        Dim rows As New List(Of Object())
        Using connection = Connect(database), command = NewCommand(connection, sql, parameters), reader = command.ExecuteReader()
            While reader.Read()
                ' Builds one array per row, with FieldCount values, turning DBNull into Nothing.
                rows.Add(Enumerable.Range(0, reader.FieldCount).Select(Function(i) If(reader.IsDBNull(i), Nothing, reader.GetValue(i))).ToArray)
            End While
        End Using
        Return rows
    End Function

    Public Function Run(ParamArray args As String()) As ProgramRunner.RunResult
        Return ProgramRunner.Run(Home, args)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server is stopped first because its data folder lies inside Home.
        StopStandIn(_Server)
        Directory.Delete(Home, True)
    End Sub

End Class
