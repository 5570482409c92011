' Runs one replication session between a local and a remote partner from the command line, and
' routes the session's log output. ReplicateWithRemoteAsync reads extra switches from the process
' command line, opens a replication log file, builds a ReplicationClient from its arguments and
' those switches, then awaits the client's own ReplicateWithRemoteAsync and maps its result to 0
' or -1. Because the client field is declared WithEvents, assigning it connects the client's
' LogEvent to the handler here. That handler echoes each message to the console in a colour set by
' level, records warnings and errors as directory events, and appends every message to the log.
' The log and the client live at module level, so each call replaces those of the previous one.
Imports System.Threading
Imports Newtonsoft.Json.Serialization
Imports System.IO
Imports System.Diagnostics.Tracing
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6
Imports GaldeLio.MyriadPlayoutCore6.Replication
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6

Namespace MyriadUtilityCL6
    Public Module ReplicatorActions

        Private WithEvents _ReplicationClient As ReplicationClient
        Private _ReplicationLog As AppLog

        Private Sub _ReplicationClient_LogEvent(eventText As String, level As ReplicationClient.LogEventLevelEnum) Handles _ReplicationClient.LogEvent
            ' Starts a fresh line when the cursor is mid-line, so a message never runs on after
            ' partial console output.
            If Console.CursorLeft > 0 Then Console.WriteLine()

            Select Case level
                Case ReplicationClient.LogEventLevelEnum.Information
                    Console.ResetColor()
                    Console.WriteLine(eventText)
                Case ReplicationClient.LogEventLevelEnum.Warning
                    Console.ForegroundColor = ConsoleColor.Yellow
                    Console.WriteLine(eventText)
                    Console.ResetColor()
                    ' Warnings are stored as system events and errors as non-system ones. These
                    ' calls are not awaited, and nothing is stored while _DirectoryDatabase is
                    ' Nothing.
                    _DirectoryDatabase?.AddEventAsync(New EventItem(DirectoryEventTypeIds.SystemGeneral, DirectoryEventGroupIds.DatabaseMaintenance, eventText, DirectoryEventStatusEnum.Identified) With {.IsSystemEvent = True})
                Case ReplicationClient.LogEventLevelEnum.Error
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine(eventText)
                    Console.ResetColor()
                    _DirectoryDatabase?.AddEventAsync(New EventItem(DirectoryEventTypeIds.SystemGeneral, DirectoryEventGroupIds.DatabaseMaintenance, eventText, DirectoryEventStatusEnum.Identified) With {.IsSystemEvent = False})
            End Select

            ' Nothing is written to file until ReplicateWithRemoteAsync has created the log, so
            ' earlier messages reach only the console.
            _ReplicationLog?.Add(AppLogItemStruct.SourceTypeEnum.Replication, level.ToString, eventText)

        End Sub

        Friend Async Function ReplicateWithRemoteAsync(replicationActions As MyriadCore6.Connections.ReplicationActionsFlags, stationId As Integer?, attrStationId As Integer, startDateUtc As Date, endDateUtc As Date, localReplication As IReplicationPartner, remoteReplication As IReplicationPartner, remoteReference As String, ct As CancellationToken) As Task(Of Integer)
            Const methodName As String = "ReplicateWithRemoteAsync"
            EnterMethod(methodName)
            Program.Progress = New ProgressClassTracker(String.Format(Global.GaldeLio.MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReplicatingWithRemoteSystemValueText, replicationActions.ToString))
            Console.WriteLine()

            ' Val takes the leading number of the switch text and gives 0 when there is none.
            Dim startMediaId As Integer = Val(GetArgStringSection(Environment.GetCommandLineArgs, "/startmediaId"))
            Dim endMediaId As Integer = Val(GetArgStringSection(Environment.GetCommandLineArgs, "/endmediaId"))
            _ReplicationLog = New AppLog
            'NOTE - there may already be a _ctsMain running log that we could potentially attach to.  If the replicator is a separate instance, it will be writing its own Log
            _ReplicationLog.SetupLogging(Path.Combine(_MyriadDatabase.FileLocations.Logs, "Replication"), My.Computer.Name.ToUpper, AppLog.FileFlags.Primary Or AppLog.FileFlags.KeepOpen, True)
            _ReplicationLog.Add(AppLogItemStruct.SourceTypeEnum.Replication, String.Format(Global.GaldeLio.MyriadDatabaseCore6.My.Resources.DatabaseResources.CommandLineColon0Text, Environment.CommandLine))

            'The replication group should (normally) just be the sourceProcessorName
            Dim changedSinceGroup As String = GetArgStringSection(Environment.GetCommandLineArgs, "/ChangedSinceGroup")
            Dim groupToUse As String = remoteReference
            ' Any non-empty group text is appended after a dot, so remoteReference "HQ" with
            ' "Nightly" gives "HQ.Nightly". Nothing or empty text leaves remoteReference alone.
            If changedSinceGroup > "" Then groupToUse &= $".{changedSinceGroup}"

            _ReplicationClient = New ReplicationClient With {
                .ReplicationActions = replicationActions,
                .ReplicationGroupName = groupToUse,
                .AttrStationId = attrStationId,
                .LocalReplication = localReplication,
                .RemoteReplication = remoteReplication,
                .Progress = _Progress,
                .MediaRangeStartId = startMediaId,
                .MediaRangeEndId = endMediaId,
                .LogStartDateUtc = startDateUtc,
                .LogEndDateUtc = endDateUtc
            }
            ' A given station limits replication to that single local station. Otherwise
            ' LocalStationId is cleared and SpecificLocalStationIds is not set here.
            If stationId.HasValue Then
                _ReplicationClient.LocalStationId = stationId
                _ReplicationClient.SpecificLocalStationIds = New List(Of Integer) From {stationId}
            Else
                _ReplicationClient.LocalStationId = Nothing
            End If

            ' A plain substring test on the whole command line: it is case-sensitive, and it also
            ' matches inside a longer switch name.
            _ReplicationClient.KeepTransportFiles = Environment.CommandLine.IndexOf("/KeepTransportFiles") >= 0
            _ReplicationClient.LocalTransportFilesFolder = GetArgStringSection(Environment.GetCommandLineArgs, "/LocalTransportFilesFolder")

            ' The folder must exist before replication starts. If it cannot be created, the run
            ' stops with -1 after WaitForAnyKey.
            If _ReplicationClient.LocalTransportFilesFolder > "" Then
                If Not SharedMethods.CreateDirectory(_ReplicationClient.LocalTransportFilesFolder, _CMDLineSilent) Then
                    AppMetrics.TrackEvent("Exit", GetPropertiesFromPairsArray(
                                          "reason", "failedToCreateLocalTransportFilesFolder"))
                    Const errMessage As String = "Failed to create LocalTransportFilesFolder"
                    ExitMethod(errMessage)
                    WaitForAnyKey()
                    Return -1
                End If
            End If

            'Should be all sorted for replication now
            Dim result As Integer = Await _ReplicationClient.ReplicateWithRemoteAsync(ct)

            ' Only a client result of 0 counts as success; every other value is reported as -1.
            If result = 0 Then
                AppMetrics.TrackEvent("ReplicateWithRemote", GetPropertiesFromPairsArray(
                                      "Actions", replicationActions.ToString
                                      ))
                ExitMethod()
                Return 0
            Else
                AppMetrics.TrackEvent("Exit", GetPropertiesFromPairsArray(
                                      "reason", "failedToOpenDatabase"))
                Const errMessage As String = "Sync failed"
                ExitMethod(errMessage)
                WaitForAnyKey()
                Return -1
            End If
        End Function

    End Module
End Namespace
