Imports System.IO

Namespace Common6

    Public Structure AppLogItemStruct
        Public Enum SourceTypeEnum
            General = 0
            Replication = 1
        End Enum
    End Structure

    ''' <summary>
    ''' A log file of an application's own (one a day in its folder, e.g. HOST_2024-03-01.log),
    ''' apart from the debug log: one line an entry, its time, source, level and text.
    ''' </summary>
    Public Class AppLog

        ''' <summary>
        ''' Primary: the application's own log of its kind; KeepOpen: a log written to often.
        ''' </summary>
        <Flags>
        Public Enum FileFlags
            None = 0
            Primary = 1
            KeepOpen = 2
        End Enum

        Private _Folder As String
        Private _Name As String
        Private ReadOnly _Lock As New Object

        ''' <summary>
        ''' Where the log goes; the day's file is begun at once (the caller starts it now), so a
        ''' folder that can't be written shows before the work starts. Each entry is appended as it
        ''' comes (a log kept open is written through the same way), so the file can be read
        ''' during a run.
        ''' </summary>
        Public Sub SetupLogging(folder As String, name As String, flags As FileFlags, startNow As Boolean)
            _Folder = folder
            _Name = name
            Add(AppLogItemStruct.SourceTypeEnum.General, $"Log started by {Process.GetCurrentProcess.ProcessName}")
        End Sub

        Public Sub Add(sourceType As AppLogItemStruct.SourceTypeEnum, text As String)
            Add(sourceType, "Information", text)
        End Sub

        ''' <summary>
        ''' Writes an entry; a log that can't be written is reported to the debug log and skipped,
        ''' as a log must not stop the work it records.
        ''' </summary>
        Public Sub Add(sourceType As AppLogItemStruct.SourceTypeEnum, level As String, text As String)
            If _Folder Is Nothing Then Exit Sub
            Dim file As String = Path.Combine(_Folder, $"{_Name}_{Date.Now:yyyy-MM-dd}.log")
            SyncLock _Lock
                Try
                    Directory.CreateDirectory(_Folder)
                    IO.File.AppendAllText(file, $"{Date.Now:yyyy-MM-dd HH:mm:ss}{vbTab}{sourceType}{vbTab}{level}{vbTab}{text}{Environment.NewLine}")
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                    ReportError($"writing the log {file}", ex, True)
                End Try
            End SyncLock
        End Sub

    End Class

End Namespace
