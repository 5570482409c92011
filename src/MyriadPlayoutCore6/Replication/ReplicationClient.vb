Imports System.IO
Imports System.Threading
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6

Namespace MyriadPlayoutCore6.Replication

    ''' <summary>
    ''' Runs a replication between a local and a remote partner: for each thing that
    ''' ReplicationActions names, the newer side's goes to the other, as far as the remote's
    ''' CanUploadContent/CanDownloadContent allow; ForceUpload (ForceDownload) sends the local
    ''' (remote) side's whatever its age, and nothing the other way. Raises LogEvent for what it does.
    ''' </summary>
    Public Class ReplicationClient

        Public Enum LogEventLevelEnum
            Information = 0
            Warning = 1
            [Error] = 2
        End Enum

        Friend Enum DirectionEnum
            None
            Upload
            Download
        End Enum

        Public Event LogEvent(eventText As String, level As LogEventLevelEnum)

        Public Property ReplicationActions As ReplicationActionsFlags
        Public Property ReplicationGroupName As String
        ''' <summary>The local station whose attributes (categories) are replicated.</summary>
        Public Property AttrStationId As Integer
        Public Property LocalReplication As IReplicationPartner
        Public Property RemoteReplication As IReplicationPartner
        Public Property Progress As ProgressClass
        ''' <summary>The media ids replicated; 0 leaves that end open.</summary>
        Public Property MediaRangeStartId As Integer
        Public Property MediaRangeEndId As Integer
        Public Property LogStartDateUtc As Date
        Public Property LogEndDateUtc As Date
        ''' <summary>The local station matched to the remote partner's opened station.</summary>
        Public Property LocalStationId As Integer?
        Public Property SpecificLocalStationIds As New List(Of Integer)
        Public Property KeepTransportFiles As Boolean
        ''' <summary>Where transport files are made; "" for a temporary folder.</summary>
        Public Property LocalTransportFilesFolder As String = ""
        Private _Errors As Integer

        Private Sub Log(text As String, Optional level As LogEventLevelEnum = LogEventLevelEnum.Information)
            If level = LogEventLevelEnum.Error Then _Errors += 1
            RaiseEvent LogEvent(text, level)
        End Sub

        ''' <summary>Whether the operation succeeded; a failure is logged as an error.</summary>
        Private Function Check(result As OperationResult, context As String) As Boolean
            If result IsNot Nothing AndAlso result.IsSuccess Then Return True
            Log($"{context} failed: {result?.FailOrExceptionMessage}", LogEventLevelEnum.Error)
            Return False
        End Function

        ''' <summary>Which way a thing goes, given when each side last changed it (Nothing: the side lacks it).</summary>
        Friend Function GetDirection(localDateUtc As Date?, remoteDateUtc As Date?) As DirectionEnum
            Dim way As DirectionEnum = DirectionEnum.None
            If ReplicationActions.HasFlag(ReplicationActionsFlags.ForceUpload) Then
                If localDateUtc.HasValue Then way = DirectionEnum.Upload
            ElseIf ReplicationActions.HasFlag(ReplicationActionsFlags.ForceDownload) Then
                If remoteDateUtc.HasValue Then way = DirectionEnum.Download
            ElseIf localDateUtc.HasValue AndAlso (Not remoteDateUtc.HasValue OrElse localDateUtc.Value > remoteDateUtc.Value) Then
                way = DirectionEnum.Upload
            ElseIf remoteDateUtc.HasValue AndAlso (Not localDateUtc.HasValue OrElse remoteDateUtc.Value > localDateUtc.Value) Then
                way = DirectionEnum.Download
            End If
            If way = DirectionEnum.Upload AndAlso Not RemoteReplication.CanUploadContent Then Return DirectionEnum.None
            If way = DirectionEnum.Download AndAlso Not RemoteReplication.CanDownloadContent Then Return DirectionEnum.None
            Return way
        End Function

        ''' <summary>
        ''' Runs the replication: 0 when everything went, -1 when something failed (each failure
        ''' is logged, and the rest still goes).
        ''' </summary>
        Public Async Function ReplicateWithRemoteAsync(ct As CancellationToken) As Task(Of Integer)
            _Errors = 0
            Dim startedUtc As Date = Date.UtcNow
            Log($"Replicating {ReplicationActions} with the remote station {RemoteReplication.Station?.StationName} ({ReplicationGroupName})")
            If Not Check(Await LocalReplication.OpenStationAsync(LocalStationId.GetValueOrDefault), $"Opening the local station {LocalStationId}") Then Return -1
            If ReplicationActions.HasFlag(ReplicationActionsFlags.DownloadStations) Then Await ReplicateStationsAsync()
            If ReplicationActions.HasFlag(ReplicationActionsFlags.ReplicateUsersOnHostname) Then Await ReplicateUsersAsync()
            If (ReplicationActions And (ReplicationActionsFlags.AllMedia Or ReplicationActionsFlags.ChangedMedia Or ReplicationActionsFlags.Libraries)) <> 0 Then Await ReplicateMediaAsync(startedUtc, ct)
            If (ReplicationActions And (ReplicationActionsFlags.Scheduling Or ReplicationActionsFlags.Adverts)) <> 0 Then Await ReplicateLogAsync(ct)
            If ct.IsCancellationRequested Then Log("Replication cancelled", LogEventLevelEnum.Error)
            Log(If(_Errors = 0, "Replication complete", $"Replication finished with {_Errors} errors"))
            Return If(_Errors = 0, 0, -1)
        End Function

        ''' <summary>
        ''' The remote's stations that the local database lacks (by station reference) are added to it.
        ''' </summary>
        Private Async Function ReplicateStationsAsync() As Task
            Progress?.AddAction("Stations")
            If Not RemoteReplication.CanDownloadContent Then
                Log("Stations: the remote system allows no download", LogEventLevelEnum.Warning)
                Return
            End If
            Dim all As New MyriadDatabaseBase.ReadStationsParams(StationInfo.StationTypeEnum.Station)
            Dim remote = Await RemoteReplication.ReadStationsAsync(all)
            Dim local = Await LocalReplication.ReadStationsAsync(all)
            If Not Check(remote, "Reading the remote stations") OrElse Not Check(local, "Reading the local stations") Then Return
            Dim added As Integer = 0
            For Each station In remote.Result.Where(Function(s) s.StationReference > "" AndAlso Not local.Result.Any(Function(l) l.StationReference = s.StationReference))
                If Check(Await LocalReplication.WriteStationAsync(station), $"Adding the station {station.StationName}") Then added += 1
            Next
            Log($"Stations: {added} added")
        End Function

        ''' <summary>
        ''' Users (by name) that one security database lacks are added to it; users carry no edit
        ''' time, so one that both hold is replaced only when a direction is forced.
        ''' </summary>
        Private Async Function ReplicateUsersAsync() As Task
            Progress?.AddAction("Users")
            Dim local = Await LocalReplication.ReadUsersAsync()
            Dim remote = Await RemoteReplication.ReadUsersAsync()
            If Not Check(local, "Reading the local users") OrElse Not Check(remote, "Reading the remote users") Then Return
            Dim sent As Integer = 0, received As Integer = 0
            For Each name In local.Result.Concat(remote.Result).Select(Function(u) u.Username).Distinct
                Dim l = local.Result.FirstOrDefault(Function(u) u.Username = name)
                Dim r = remote.Result.FirstOrDefault(Function(u) u.Username = name)
                Dim way = GetDirection(If(l Is Nothing, Nothing, New Date?(Date.MinValue)), If(r Is Nothing, Nothing, New Date?(Date.MinValue)))
                If way = DirectionEnum.Upload AndAlso Check(Await RemoteReplication.WriteUserAsync(l), $"Sending the user {name}") Then sent += 1
                If way = DirectionEnum.Download AndAlso Check(Await LocalReplication.WriteUserAsync(r), $"Receiving the user {name}") Then received += 1
            Next
            Log($"Users: {sent} sent, {received} received")
        End Function

        ''' <summary>
        ''' Media items (AllMedia, or ChangedMedia: only those edited on either side since the
        ''' group's last replication) travel as transport files, keeping their edit time; with
        ''' Libraries their attributes go the same way (alone, Libraries moves only the attributes
        ''' of items both sides hold).
        ''' </summary>
        Private Async Function ReplicateMediaAsync(startedUtc As Date, ct As CancellationToken) As Task
            Progress?.AddAction("Media")
            Dim media As Boolean = (ReplicationActions And (ReplicationActionsFlags.AllMedia Or ReplicationActionsFlags.ChangedMedia)) <> 0
            Dim remoteAttributesId As Integer = RemoteReplication.Station.AttributesId
            Dim localItems = Await LocalReplication.ReadMediaAsync(MediaRangeStartId, MediaRangeEndId, AttrStationId)
            Dim remoteItems = Await RemoteReplication.ReadMediaAsync(MediaRangeStartId, MediaRangeEndId, remoteAttributesId)
            If Not Check(localItems, "Reading the local media") OrElse Not Check(remoteItems, "Reading the remote media") Then Return
            Dim since As Date? = Nothing
            If media AndAlso Not ReplicationActions.HasFlag(ReplicationActionsFlags.AllMedia) Then
                Dim info = Await LocalReplication.ReadReplicationInfoAsync(ReplicationGroupName)
                If Not Check(info, "Reading the replication information") Then Return
                since = info.Result
                Log(If(since.HasValue, $"Media changed since {since:yyyy-MM-dd HH:mm:ss} UTC", "The group's first replication: all media"))
            End If
            Dim folder As String = If(LocalTransportFilesFolder > "", LocalTransportFilesFolder, Path.Combine(Path.GetTempPath(), "Transport-" & Guid.NewGuid.ToString("N")))
            Directory.CreateDirectory(folder)
            Dim locals = localItems.Result.ToDictionary(Function(i) i.MediaId)
            Dim remotes = remoteItems.Result.ToDictionary(Function(i) i.MediaId)
            Dim sent As Integer = 0, received As Integer = 0, attributed As Integer = 0
            For Each id In locals.Keys.Union(remotes.Keys).OrderBy(Function(k) k)
                If ct.IsCancellationRequested Then Exit For
                Dim l As MediaItem = Nothing, r As MediaItem = Nothing
                locals.TryGetValue(id, l)
                remotes.TryGetValue(id, r)
                If since.HasValue AndAlso Not {l, r}.Any(Function(i) i IsNot Nothing AndAlso i.EditedDateUtc > since.Value) Then Continue For
                Dim way = GetDirection(l?.EditedDateUtc, r?.EditedDateUtc)
                If way = DirectionEnum.None Then Continue For
                Dim up As Boolean = way = DirectionEnum.Upload
                Dim source As MediaItem = If(up, l, r)
                Dim target As IReplicationPartner = If(up, RemoteReplication, LocalReplication)
                If media Then
                    If Not Await TransferAsync(If(up, LocalReplication, RemoteReplication), target, source, folder) Then Continue For
                    Log($"{If(up, "Sent", "Received")} media item {id} {source.Title}")
                    If up Then sent += 1 Else received += 1
                ElseIf If(up, r, l) Is Nothing Then
                    Continue For
                End If
                If ReplicationActions.HasFlag(ReplicationActionsFlags.Libraries) AndAlso
                    Check(Await target.WriteAttributesAsync(id, If(up, remoteAttributesId, AttrStationId), source.Attributes), $"Writing the attributes of media item {id}") Then attributed += 1
            Next
            If LocalTransportFilesFolder = "" AndAlso Not KeepTransportFiles Then Directory.Delete(folder, True)
            Log($"Media: {sent} items sent, {received} received; attributes of {attributed} items written")
            If media AndAlso _Errors = 0 AndAlso Not ct.IsCancellationRequested Then
                Check(Await LocalReplication.WriteReplicationInfoAsync(ReplicationGroupName, startedUtc), "Remembering the replication")
            End If
        End Function

        Private Async Function TransferAsync(from As IReplicationPartner, [to] As IReplicationPartner, item As MediaItem, folder As String) As Task(Of Boolean)
            Dim fileName As String = Path.Combine(folder, MyriadMedia.GetMediaItemFileTitle(item.MediaId) & ".zip")
            File.Delete(fileName)
            Try
                Return Check(Await from.ExportTransportFileAsync(item.MediaId, fileName), $"Exporting media item {item.MediaId}") AndAlso
                       Check(Await [to].ImportTransportFileAsync(item.MediaId, fileName, item.EditedDateUtc), $"Importing media item {item.MediaId}")
            Finally
                If Not KeepTransportFiles Then File.Delete(fileName)
            End Try
        End Function

        ''' <summary>
        ''' The log hours from LogStartDateUtc to LogEndDateUtc of the local station and the
        ''' remote's: Scheduling replaces the older side's hour with the newer's; Adverts only puts
        ''' the newer side's adverts into the other's breaks.
        ''' </summary>
        Private Async Function ReplicateLogAsync(ct As CancellationToken) As Task
            Progress?.AddAction("Log")
            Dim localStation As Integer = LocalStationId.GetValueOrDefault
            Dim remoteStation As Integer = RemoteReplication.Station.StationId
            Dim localLog = Await LocalReplication.ReadLogAsync(localStation, LogStartDateUtc, LogEndDateUtc)
            Dim remoteLog = Await RemoteReplication.ReadLogAsync(remoteStation, LogStartDateUtc, LogEndDateUtc)
            If Not Check(localLog, "Reading the local log") OrElse Not Check(remoteLog, "Reading the remote log") Then Return
            Dim locals = localLog.Result.GroupBy(Function(i) i.HourStartDateTimeUtc).ToDictionary(Function(g) g.Key, Function(g) g.ToList)
            Dim remotes = remoteLog.Result.GroupBy(Function(i) i.HourStartDateTimeUtc).ToDictionary(Function(g) g.Key, Function(g) g.ToList)
            Dim sent As Integer = 0, received As Integer = 0
            For Each hourUtc In locals.Keys.Union(remotes.Keys).OrderBy(Function(h) h)
                If ct.IsCancellationRequested Then Exit For
                Dim l As List(Of LogItem) = Nothing, r As List(Of LogItem) = Nothing
                locals.TryGetValue(hourUtc, l)
                remotes.TryGetValue(hourUtc, r)
                Dim way = GetDirection(If(l Is Nothing, Nothing, New Date?(l.Max(Function(i) i.EditedDateUtc))), If(r Is Nothing, Nothing, New Date?(r.Max(Function(i) i.EditedDateUtc))))
                If way = DirectionEnum.None Then Continue For
                Dim up As Boolean = way = DirectionEnum.Upload
                Dim source As List(Of LogItem) = If(up, l, r)
                Dim items As List(Of LogItem) = If(ReplicationActions.HasFlag(ReplicationActionsFlags.Scheduling), source, MergeAdverts(If(If(up, r, l), New List(Of LogItem)), source))
                Dim result = Await If(up, RemoteReplication, LocalReplication).WriteLogHourAsync(If(up, remoteStation, localStation), hourUtc, items, source.Max(Function(i) i.EditedDateUtc))
                If Check(result, $"Writing the log hour {hourUtc:yyyy-MM-dd HH:mm} UTC") Then
                    If up Then sent += 1 Else received += 1
                End If
            Next
            Log($"Log: {sent} hours sent, {received} received")
        End Function

        ''' <summary>
        ''' The target hour's items with its adverts replaced by the source hour's: each source
        ''' break's adverts follow the target's break at the same time, or the break is put in at
        ''' its time. The hour start (and so its AdvertsMerged) is the source's.
        ''' </summary>
        Friend Shared Function MergeAdverts(target As List(Of LogItem), source As List(Of LogItem)) As List(Of LogItem)
            Dim items = source.Where(Function(i) i.ItemType = MyriadItemTypes.HourStart).
                Concat(target.Where(Function(i) Not i.IsAdvert AndAlso i.ItemType <> MyriadItemTypes.HourStart)).ToList
            Dim index As Integer = -1
            For Each item In source
                If item.ItemType = MyriadItemTypes.AdvertBreak Then
                    index = MyriadLog.FindOrInsertBreak(items, item)
                ElseIf item.IsAdvert AndAlso index >= 0 Then
                    index += 1
                    items.Insert(index, item)
                End If
            Next
            Return items
        End Function

    End Class

End Namespace
