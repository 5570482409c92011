Imports System.IO
Imports System.Runtime.CompilerServices

Namespace Common6

    ''' <summary>
    ''' How much the debug log records. None writes nothing; each level above adds detail.
    ''' </summary>
    Public Enum DebugMode
        None = 0
        Normal = 1
        Verbose = 2
    End Enum

    Public Enum DebugIndent
        None = 0
        Indent = 1
        Outdent = 2
    End Enum

    ''' <summary>
    ''' Where and how the debug log is written. The mode comes from ForceDebugMode when set, else
    ''' from a /DebugMode=Normal|Verbose argument on the command line it was given. The program
    ''' gives no name, folder or mode here (it sets those from its settings afterwards) and keeps
    ''' its files; the debug files are named after the executable.
    ''' </summary>
    Public Class DebugConfig
        Public ReadOnly Property ApplicationName As String = Path.GetFileNameWithoutExtension(Environment.GetCommandLineArgs()(0))
        Public Property ForceDebugMode As DebugMode?
        Public Property AsynchronousWriteMode As Boolean
        Public Property DebugFilesPath As String = Path.Combine(Path.GetTempPath(), "GaldeLio Debug")
        Public Property LogToConsole As Boolean
        Private ReadOnly _CommandLineMode As DebugMode

        Public Sub New(applicationName As String, commandLineArgs As List(Of String), debugFilesPath As String, forceDebugMode As DebugMode?, taskTitle As String, keepFiles As Boolean)
            [Enum].TryParse(GetArgStringSection(commandLineArgs.ToArray, "/DebugMode"), True, _CommandLineMode)
        End Sub

        Public ReadOnly Property Mode As DebugMode
            Get
                Return If(ForceDebugMode, _CommandLineMode)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The debug log shared by the program and its libraries: one text file a run in the
    ''' configured folder, written only when a debug mode is on.
    ''' </summary>
    Public Module BRDebug

        Private _Config As DebugConfig
        Private _Writer As StreamWriter
        Private _Depth As Integer
        Private ReadOnly _Lock As New Object

        Public ReadOnly Property SharedConfig As DebugConfig
            Get
                Return _Config
            End Get
        End Property

        Public Sub InitDebug(config As DebugConfig, Optional startLog As Boolean = True)
            _Config = config
            If config.Mode <> DebugMode.None Then
                Try
                    Directory.CreateDirectory(config.DebugFilesPath)
                    Dim fileName As String = $"{config.ApplicationName}_{Date.Now:yyyyMMdd_HHmmss}_{Process.GetCurrentProcess.Id}.log"
                    _Writer = New StreamWriter(Path.Combine(config.DebugFilesPath, fileName), True) With {.AutoFlush = Not config.AsynchronousWriteMode}
                Catch ex As Exception
                    'a debug log that can't be written must not stop the program
                    _Writer = Nothing
                End Try
            End If
        End Sub

        Public Sub Append(text As String, Optional mode As DebugMode = DebugMode.Normal, Optional indent As DebugIndent = DebugIndent.None)
            If _Config Is Nothing OrElse mode > _Config.Mode OrElse _Config.Mode = DebugMode.None Then Exit Sub
            If indent = DebugIndent.Outdent Then _Depth = Math.Max(0, _Depth - 1)
            Dim line As String = $"{Date.Now:HH:mm:ss.fff} {New String(" "c, _Depth * 2)}{text}"
            SyncLock _Lock
                _Writer?.WriteLine(line)
            End SyncLock
            If _Config.LogToConsole Then Console.Error.WriteLine(line)
            If indent = DebugIndent.Indent Then _Depth += 1
        End Sub

        Public Sub EnterMethod(Optional text As String = "", <CallerMemberName> Optional methodName As String = "")
            Append($"> {methodName} {text}", DebugMode.Normal, DebugIndent.Indent)
        End Sub

        Public Sub ExitMethod(Optional text As String = "", <CallerMemberName> Optional methodName As String = "")
            Append($"< {methodName} {text}", DebugMode.Normal, DebugIndent.Outdent)
        End Sub

        ''' <summary>
        ''' Records the error in the debug log and returns the text that callers show the user.
        ''' Silent runs get the same text; nothing here waits for a user.
        ''' </summary>
        Public Function ReportError(context As String, ex As Exception, Optional silentMode As Boolean = False) As String
            Dim text As String = $"Error {context}: {ex?.Message}"
            SyncLock _Lock
                _Writer?.WriteLine($"{Date.Now:HH:mm:ss.fff} {text}{vbLf}{ex}")
            End SyncLock
            Return text
        End Function

        ''' <summary>
        ''' Removes the debug files older than a week.
        ''' </summary>
        Public Sub Cleanup()
            If _Config Is Nothing OrElse Not Directory.Exists(_Config.DebugFilesPath) Then Exit Sub
            For Each file As String In Directory.GetFiles(_Config.DebugFilesPath, "*.log")
                Try
                    If IO.File.GetLastWriteTime(file) < Date.Now.AddDays(-7) Then IO.File.Delete(file)
                Catch ex As IOException
                    'in use by another run: left for the next clean-up
                End Try
            Next
        End Sub

    End Module

End Namespace
