Imports System.Data.SqlClient
Imports System.Globalization
Imports GaldeLio.MyriadCore6

Namespace MyriadDatabaseCore6

    ''' <summary>
    ''' A station's log in the playout database: hours of items, addressed by sequence.
    ''' </summary>
    Partial Public Class MyriadLog : Inherits ILog

        Public Enum ImportLogReportingEnum
            None = 0
            [Partial] = 1
        End Enum

        Public Class ImportLogParams
            Public Property StartDateUtc As Date
            Public Property EndDateUtc As Date
            Public Property OverwriteExisting As Boolean
            Public Property Reporting As ImportLogReportingEnum
            Public Property Progress As ProgressClass
            Public Property Reason As ScheduleReasonEnum
        End Class

        ''' <summary>
        ''' The callers mark the hours merged and name no advert log file (the settings name it).
        ''' </summary>
        Public Class MergeAdvertLogsParams
            Public Property StartDateUtc As Date
            Public Property EndDateUtc As Date
            Public Property OverWriteExistingBreaks As Boolean

            Public Sub New(startDateUtc As Date, endDateUtc As Date, markHoursMerged As Boolean, advertLogFile As String, reason As ScheduleReasonEnum)
                Me.StartDateUtc = startDateUtc
                Me.EndDateUtc = endDateUtc
            End Sub
        End Class

        Public Class MergeAdvertLogResult : Inherits BooleanResult
            Public Property TotalBreaksFound As Integer
            Public Property TotalAdvertsMerged As Integer
        End Class

        Public Class DeleteHoursParams
            Public Enum DeleteHoursReasonEnum
                Unknown = 0
                Remove = 1
            End Enum

            Public Property FirstHourUtc As Date
            Public Property LastHourUtc As Date
            Public Property Reason As DeleteHoursReasonEnum
        End Class

        ''' <summary>
        ''' The caller removes every advert (no advertMediaIds) and marks the hours not merged.
        ''' </summary>
        Public Class RemoveAdvertsParams
            Public Property StartDateUtc As Date
            Public Property EndDateUtc As Date

            Public Sub New(startDateUtc As Date, endDateUtc As Date, markHoursUnmerged As Boolean, advertMediaIds As List(Of Integer), reason As ScheduleReasonEnum)
                Me.StartDateUtc = startDateUtc
                Me.EndDateUtc = endDateUtc
            End Sub
        End Class

        Public Class RemoveAdvertsResult : Inherits BooleanResult
            Public Property AdvertsRemoved As Integer
        End Class

        Public Class AiVoiceLinkResult : Inherits BooleanResult
            Public Property LogItem As LogItem
            Public Property ChangedItems As New List(Of LogItem)
        End Class

        Public Event HoursChangedEvent(sender As ILog, e As ILog.LogHoursChangedEventArgs)

        Public ReadOnly Property MyriadDatabase As MyriadDatabase
        Private ReadOnly _StationId As Integer

        Public Overrides ReadOnly Property StationId As Integer
            Get
                Return _StationId
            End Get
        End Property
        Public Property StationSettings As New StationSettings

        Public Sub New(database As MyriadDatabase, stationId As Integer)
            MyriadDatabase = database
            _StationId = stationId
        End Sub

#Region "Sequences"

        ''' <summary>
        ''' Items are addressed by sequence: the UTC hour as yyyyMMddHH times ItemsPerHour, plus the
        ''' item's index in the hour, 0 being the hour-start item; e.g. 20240301100003 is the third
        ''' item of 2024-03-01 10:00 UTC.
        ''' </summary>
        Public Const ItemsPerHour As Long = 10000

        Public Shared Function GetSequenceWithHourStartIndex(hourUtc As Date) As Long
            Return CLng(hourUtc.ToString("yyyyMMddHH", CultureInfo.InvariantCulture)) * ItemsPerHour
        End Function

        Public Shared Function GetSequenceWithLastIndex(hourUtc As Date) As Long
            Return GetSequenceWithHourStartIndex(hourUtc) + ItemsPerHour - 1
        End Function

        ''' <summary>
        ''' The UTC hour that a sequence is in.
        ''' </summary>
        Public Shared Function GetHourFromSequence(sequence As Long) As Date
            Return Date.ParseExact(CStr(sequence \ ItemsPerHour), "yyyyMMddHH", CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal)
        End Function

        Friend Shared Function GetHour(timeUtc As Date) As Date
            Return New Date(timeUtc.Year, timeUtc.Month, timeUtc.Day, timeUtc.Hour, 0, 0, DateTimeKind.Utc)
        End Function

#End Region

#Region "Reading and writing hours"

        ''' <summary>
        ''' The items from firstSequence to lastSequence in order; filter, when given, names the item
        ''' types to keep, separated by commas (e.g. "AdvertBreak,Advert"). Items carry their own
        ''' titles and lengths; with additionalInfo MediaItem an item named by media id also gets its
        ''' media's external reference. Nothing on a database error.
        ''' </summary>
        Public Function ReadItems(firstSequence As Long, lastSequence As Long, additionalInfo As LogItemAdditionalInfoEnum, filter As String, silentMode As Boolean) As List(Of LogItem)
            Try
                Dim items = ReadItemsAsync(firstSequence, lastSequence, filter).GetAwaiter.GetResult()
                If additionalInfo.HasFlag(LogItemAdditionalInfoEnum.MediaItem) Then
                    ' Read once a media item, however often the log plays it.
                    For Each played In items.Where(Function(i) i.MediaId > 0 AndAlso i.ExternalReference = "").GroupBy(Function(i) i.MediaId)
                        Dim reference = If(MyriadDatabase.Media.ReadItem(played.Key, silentMode)?.ExternalReference, "")
                        For Each item In played
                            item.ExternalReference = reference
                        Next
                    Next
                End If
                Return items
            Catch ex As SqlException
                ReportError("reading the log", ex, silentMode)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The hour-start items of the hours from firstHourUtc to lastHourUtc (those that exist);
        ''' the caller gives no filter of its own.
        ''' </summary>
        Public Async Function ReadHourStartItemsAsync(firstHourUtc As Date, lastHourUtc As Date, filter As String, silentMode As Boolean) As Task(Of List(Of LogItem))
            Try
                Return Await ReadItemsAsync(GetSequenceWithHourStartIndex(firstHourUtc), GetSequenceWithLastIndex(lastHourUtc), "HourStart")
            Catch ex As SqlException
                ReportError("reading the log's hours", ex, silentMode)
                Return Nothing
            End Try
        End Function

        Friend Async Function ReadItemsAsync(firstSequence As Long, lastSequence As Long, filter As String) As Task(Of List(Of LogItem))
            Dim items As List(Of LogItem)
            Using connection As SqlConnection = MyriadDatabase.OpenConnection()
                items = Await ReadAsync(connection, "SELECT ItemSequence, ItemType, MediaId, ExternalReference, Title, Artist, ReferenceDateTimeUtc, ReferenceLength, AdvertsMerged, EditedDateUtc FROM LogItems WHERE StationId = @station AND ItemSequence BETWEEN @first AND @last ORDER BY ItemSequence",
                                        AddressOf ReadLogItem, "@station", StationId, "@first", firstSequence, "@last", lastSequence)
            End Using
            If filter > "" Then
                Dim types = filter.Split(","c).Select(Function(t) t.Trim.ToUpperInvariant).ToList
                items = items.Where(Function(i) types.Contains(i.ItemType.ToString.ToUpperInvariant)).ToList
            End If
            Return items
        End Function

        Private Shared Function ReadLogItem(r As SqlDataReader) As LogItem
            Dim item As New LogItem With {
                .ItemSequence = r.GetInt64(0), .ItemType = CType(r.GetInt32(1), MyriadItemTypes), .MediaId = r.GetInt32(2),
                .ExternalReference = SafeItem(r, "ExternalReference", ""), .Title = SafeItem(r, "Title", ""), .Artist = SafeItem(r, "Artist", ""),
                .ReferenceDateTimeUtc = Date.SpecifyKind(r.GetDateTime(6), DateTimeKind.Utc), .AdvertsMerged = r.GetBoolean(8)}
            If Not r.IsDBNull(7) Then item.ReferenceLength = TimeSpan.FromSeconds(r.GetDouble(7))
            If Not r.IsDBNull(9) Then item.EditedDateUtc = r.GetDateTime(9)
            item.HourStartDateTimeUtc = GetHourFromSequence(item.ItemSequence)
            Return item
        End Function

        ''' <summary>
        ''' Replaces an hour of the log with its hour-start item (index 0, carrying advertsMerged)
        ''' and the given items in order (indexes from 1, set in the items). Hour-start items among
        ''' them are left out. Raises no event: the caller tells of the change as a whole. One command
        ''' of ten parameters an item, so an hour holds at most 200 items (SQL Server's 2,100).
        ''' The hour is stamped as edited now, or at editedDateUtc (a copy keeping its source's time).
        ''' </summary>
        Public Async Function WriteHourAsync(hourUtc As Date, items As IEnumerable(Of LogItem), advertsMerged As Boolean, Optional editedDateUtc As Date? = Nothing) As Task
            Dim hour = GetHour(hourUtc)
            Dim first = GetSequenceWithHourStartIndex(hour)
            Dim all = {New LogItem With {.ItemType = MyriadItemTypes.HourStart, .ReferenceDateTimeUtc = hour, .AdvertsMerged = advertsMerged}}.
                Concat(items.Where(Function(i) i.ItemType <> MyriadItemTypes.HourStart)).ToList
            Dim sql As New Text.StringBuilder("DELETE FROM LogItems WHERE StationId = @station AND ItemSequence BETWEEN @first AND @last; " &
                                             "INSERT INTO LogItems (StationId, ItemSequence, ItemType, MediaId, ExternalReference, Title, Artist, ReferenceDateTimeUtc, ReferenceLength, AdvertsMerged, EditedDateUtc) VALUES ")
            Dim parameters As New List(Of Object) From {"@station", StationId, "@first", first, "@last", first + ItemsPerHour - 1, "@edited", If(editedDateUtc, Date.UtcNow)}
            For i = 0 To all.Count - 1
                With all(i)
                    .ItemSequence = first + i
                    .HourStartDateTimeUtc = hour
                    sql.Append(If(i > 0, ", ", "")).Append($"(@station, @q{i}, @t{i}, @m{i}, @e{i}, @ti{i}, @a{i}, @d{i}, @l{i}, @am{i}, @edited)")
                    parameters.AddRange({$"@q{i}", .ItemSequence, $"@t{i}", CInt(.ItemType), $"@m{i}", .MediaId, $"@e{i}", .ExternalReference, $"@ti{i}", .Title, $"@a{i}", .Artist,
                                         $"@d{i}", Date.SpecifyKind(.ReferenceDateTimeUtc, DateTimeKind.Utc), $"@l{i}", .ReferenceLength?.TotalSeconds, $"@am{i}", .AdvertsMerged})
                End With
            Next
            Using connection As SqlConnection = MyriadDatabase.OpenConnection()
                Await ExecuteAsync(connection, sql.ToString, parameters.ToArray)
            End Using
        End Function

        ''' <summary>
        ''' Tells of a change to the hours as one event, from the first hour to the last; the
        ''' scheduler, advert scheduler and AI voice links call it once they have written theirs.
        ''' </summary>
        Friend Sub RaiseHoursChanged(hoursUtc As List(Of Date), changeType As HoursChangeTypeEnum)
            If hoursUtc.Count > 0 Then RaiseEvent HoursChangedEvent(Me, New LogHoursChangedEventArgs(hoursUtc.Min, hoursUtc.Max, changeType))
        End Sub

#End Region

#Region "Import, merge and remove"

        ''' <summary>
        ''' The days whose log files cover startUtc to endUtc: UTC or local dates as the files are named.
        ''' </summary>
        Private Shared Iterator Function GetFileDays(startUtc As Date, endUtc As Date, useUtc As Boolean) As IEnumerable(Of Date)
            Dim day = If(useUtc, startUtc.ToUniversalTime, startUtc.ToLocalTime).Date
            Dim lastDay = If(useUtc, endUtc.ToUniversalTime, endUtc.ToLocalTime).Date
            Do While day <= lastDay
                Yield day
                day = day.AddDays(1)
            Loop
        End Function

        ''' <summary>
        ''' The items of a day's log file (the one the settings name for the day), shown as an
        ''' action of the progress; an item named by an external reference gets the media id of the
        ''' media item that has it. Nothing, with the failure added to result, when there is no
        ''' such file or it can't be read.
        ''' </summary>
        Private Async Function LoadDayAsync(settings As StationSettings.LogFileSettings, day As Date, progress As ProgressClass, result As OperationResult) As Task(Of List(Of LogItem))
            Dim fileName = settings.GetRelatedFilenames(day).FirstOrDefault
            Dim logFile As New ScheduledLogFile
            Dim failure As String = ""
            If fileName Is Nothing Then
                fileName = settings.GetFilenames(day).FirstOrDefault
                failure = "missing"
            ElseIf Not Await logFile.LoadFileAsync(fileName, day, True, ScheduledLogFile.LoadPeriodEnum.Day, 0) Then
                failure = "unreadable"
            End If
            For Each reference In logFile.LogItems.Where(Function(i) i.MediaId = 0 AndAlso i.ExternalReference > "").GroupBy(Function(i) i.ExternalReference)
                Dim mediaId = Await MyriadDatabase.Media.FindMediaIdByExternalReferenceAsync(reference.Key, True)
                For Each item In reference
                    item.MediaId = mediaId
                Next
            Next
            ' The console shows 50 characters of a caption, so it names the file alone.
            progress?.AddAction($"{day:yyyy-MM-dd}: {IO.Path.GetFileName(fileName)} {failure}")
            If failure = "" Then Return logFile.LogItems
            result.FailMessage &= $"{fileName} {failure}. "
            Return Nothing
        End Function

        ''' <summary>
        ''' Reads each day's main log file into the log's hours between the dates: an hour that
        ''' exists is kept unless OverwriteExisting, otherwise replaced by the file's items of that
        ''' hour, in the file's order (a break's adverts may run past the next item's time). Fails
        ''' (after doing the other days) when a day's file is missing or unreadable.
        ''' </summary>
        Public Async Function ImportLogAsync(params As ImportLogParams) As Task(Of BooleanResult)
            Dim result As New BooleanResult(True)
            Dim written As New List(Of Date)
            Dim kept = 0
            Try
                For Each fileDay In GetFileDays(params.StartDateUtc, params.EndDateUtc, StationSettings.MainLogs.UseUTCForFilenames)
                    Dim items = Await LoadDayAsync(StationSettings.MainLogs, fileDay, params.Progress, result)
                    If items Is Nothing Then Continue For
                    Dim hours = items.Where(Function(i) i.ItemType <> MyriadItemTypes.HourStart AndAlso i.ReferenceDateTimeUtc >= params.StartDateUtc AndAlso i.ReferenceDateTimeUtc <= params.EndDateUtc).
                        GroupBy(Function(i) GetHour(i.ReferenceDateTimeUtc)).OrderBy(Function(h) h.Key).ToList
                    If hours.Count = 0 Then Continue For
                    Dim existing = (Await ReadItemsAsync(GetSequenceWithHourStartIndex(hours.First.Key), GetSequenceWithLastIndex(hours.Last.Key), "HourStart")).Select(Function(i) i.HourStartDateTimeUtc).ToList
                    Dim dayWritten As New List(Of Date)
                    For Each hourItems In hours
                        If existing.Contains(hourItems.Key) AndAlso Not params.OverwriteExisting Then
                            kept += 1
                        Else
                            Await WriteHourAsync(hourItems.Key, hourItems, False)
                            dayWritten.Add(hourItems.Key)
                        End If
                    Next
                    RaiseHoursChanged(dayWritten, HoursChangeTypeEnum.Imported)
                    written.AddRange(dayWritten)
                Next
            Catch ex As SqlException
                Return New BooleanResult(ReportError("importing the main log", ex, True), ex)
            End Try
            params.Progress?.AddAction($"{written.Count} hours imported, {kept} kept")
            Return result
        End Function

        ''' <summary>
        ''' Puts each day's advert log into the log's breaks between the dates. In an advert log a
        ''' break line is followed by its adverts (adverts before any break line make a break at the
        ''' first one's time). A break goes into the log's break at the same time, or is added at its
        ''' time (making the hour if need be); a break that already holds adverts keeps them unless
        ''' OverWriteExistingBreaks. Hours changed are marked merged.
        ''' </summary>
        Public Async Function MergeAdvertLogAsync(params As MergeAdvertLogsParams, reporting As ImportLogReportingEnum, progress As ProgressClass) As Task(Of MergeAdvertLogResult)
            Dim result As New MergeAdvertLogResult With {.Result = True}
            Try
                For Each fileDay In GetFileDays(params.StartDateUtc, params.EndDateUtc, StationSettings.AdvertLogs.UseUTCForFilenames)
                    Dim items = Await LoadDayAsync(StationSettings.AdvertLogs, fileDay, progress, result)
                    If items Is Nothing Then Continue For
                    Dim breaks As New List(Of List(Of LogItem))
                    For Each item In items
                        If item.ItemType = MyriadItemTypes.AdvertBreak Then
                            breaks.Add(New List(Of LogItem) From {item})
                        ElseIf item.IsAdvert Then
                            If breaks.Count = 0 Then breaks.Add(New List(Of LogItem) From {New LogItem With {.ItemType = MyriadItemTypes.AdvertBreak, .ReferenceDateTimeUtc = item.ReferenceDateTimeUtc}})
                            breaks.Last.Add(item)
                        End If
                    Next
                    Dim changed As New List(Of Date)
                    For Each hourItems In breaks.Where(Function(b) b(0).ReferenceDateTimeUtc >= params.StartDateUtc AndAlso b(0).ReferenceDateTimeUtc <= params.EndDateUtc).GroupBy(Function(b) GetHour(b(0).ReferenceDateTimeUtc))
                        result.TotalBreaksFound += hourItems.Count
                        Dim logItems = Await ReadItemsAsync(GetSequenceWithHourStartIndex(hourItems.Key), GetSequenceWithLastIndex(hourItems.Key), "")
                        logItems.RemoveAll(Function(i) i.ItemType = MyriadItemTypes.HourStart)
                        Dim hourChanged = False
                        For Each advertBreak In hourItems
                            Dim index = FindOrInsertBreak(logItems, advertBreak(0))
                            Dim count = 0
                            Do While index + 1 + count < logItems.Count AndAlso logItems(index + 1 + count).IsAdvert
                                count += 1
                            Loop
                            If count > 0 AndAlso Not params.OverWriteExistingBreaks Then Continue For
                            logItems.RemoveRange(index + 1, count)
                            logItems.InsertRange(index + 1, advertBreak.Skip(1))
                            result.TotalAdvertsMerged += advertBreak.Count - 1
                            hourChanged = True
                        Next
                        If hourChanged Then
                            Await WriteHourAsync(hourItems.Key, logItems, True)
                            changed.Add(hourItems.Key)
                        End If
                    Next
                    RaiseHoursChanged(changed, HoursChangeTypeEnum.AdvertsChanged)
                Next
            Catch ex As SqlException
                result.Exception = ex
                ReportError("merging the advert log", ex, True)
            End Try
            progress?.AddAction($"{result.TotalAdvertsMerged} adverts merged into {result.TotalBreaksFound} breaks")
            Return result
        End Function

        ''' <summary>
        ''' The index of the items' break at the time of advertBreak; when they have none there,
        ''' advertBreak is put in before the first later item and its index returned.
        ''' </summary>
        Friend Shared Function FindOrInsertBreak(items As List(Of LogItem), advertBreak As LogItem) As Integer
            Dim index = items.FindIndex(Function(i) i.ItemType = MyriadItemTypes.AdvertBreak AndAlso i.ReferenceDateTimeUtc = advertBreak.ReferenceDateTimeUtc)
            If index >= 0 Then Return index
            index = items.FindIndex(Function(i) i.ReferenceDateTimeUtc > advertBreak.ReferenceDateTimeUtc)
            If index < 0 Then index = items.Count
            items.Insert(index, advertBreak)
            Return index
        End Function

        ''' <summary>
        ''' Deletes the log's hours from FirstHourUtc to LastHourUtc (whole hours).
        ''' </summary>
        Public Async Function DeleteHoursAsync(params As DeleteHoursParams, reporting As ImportLogReportingEnum, progress As ProgressClass) As Task(Of Boolean)
            Dim first = GetSequenceWithHourStartIndex(params.FirstHourUtc)
            Dim last = GetSequenceWithLastIndex(params.LastHourUtc)
            Try
                Using connection As SqlConnection = MyriadDatabase.OpenConnection()
                    Dim hours = CInt(Await ScalarAsync(connection, "SELECT COUNT(*) FROM LogItems WHERE StationId = @station AND ItemSequence BETWEEN @first AND @last AND ItemType = @hourStart",
                                                       "@station", StationId, "@first", first, "@last", last, "@hourStart", CInt(MyriadItemTypes.HourStart)))
                    Await ExecuteAsync(connection, "DELETE FROM LogItems WHERE StationId = @station AND ItemSequence BETWEEN @first AND @last", "@station", StationId, "@first", first, "@last", last)
                    progress?.AddAction($"{hours} hours removed")
                End Using
            Catch ex As SqlException
                ReportError("deleting log hours", ex, True)
                Return False
            End Try
            RaiseHoursChanged(New List(Of Date) From {GetHourFromSequence(first), GetHourFromSequence(last)}, HoursChangeTypeEnum.Deleted)
            Return True
        End Function

        ''' <summary>
        ''' Empties the breaks of the hours from StartDateUtc to EndDateUtc: their adverts are
        ''' deleted, the breaks stay, and the hours are marked as not merged, so adverts can be
        ''' merged into them again.
        ''' </summary>
        Public Async Function RemoveAdvertsAsync(params As RemoveAdvertsParams, progress As ProgressItem, silentMode As Boolean) As Task(Of RemoveAdvertsResult)
            Dim first = GetSequenceWithHourStartIndex(params.StartDateUtc)
            Dim last = GetSequenceWithLastIndex(params.EndDateUtc)
            Dim range As Object() = {"@station", StationId, "@first", first, "@last", last}
            Dim result As New RemoveAdvertsResult With {.Result = True}
            Try
                Using connection As SqlConnection = MyriadDatabase.OpenConnection()
                    result.AdvertsRemoved = Await ExecuteAsync(connection, "DELETE FROM LogItems WHERE StationId = @station AND ItemSequence BETWEEN @first AND @last AND ItemType IN (@advert, @recordingAd)",
                                                               range.Concat({"@advert", CInt(MyriadItemTypes.Advert), "@recordingAd", CInt(MyriadItemTypes.RecordingAd)}).ToArray)
                    Await ExecuteAsync(connection, "UPDATE LogItems SET AdvertsMerged = @merged WHERE StationId = @station AND ItemSequence BETWEEN @first AND @last AND ItemType = @hourStart",
                                       range.Concat({"@merged", False, "@hourStart", CInt(MyriadItemTypes.HourStart)}).ToArray)
                End Using
            Catch ex As SqlException
                ReportError("removing adverts from the log", ex, silentMode)
                Return New RemoveAdvertsResult With {.Exception = ex}
            End Try
            If progress IsNot Nothing Then progress.Caption = $"{result.AdvertsRemoved} adverts removed from the log"
            RaiseHoursChanged(New List(Of Date) From {GetHourFromSequence(first), GetHourFromSequence(last)}, HoursChangeTypeEnum.AdvertsChanged)
            Return result
        End Function

#End Region

    End Class

End Namespace

Namespace MyriadDatabaseCore6

    Partial Public Class MyriadDatabase

        Private ReadOnly _PlayoutLogs As New Dictionary(Of Integer, MyriadLog)

        ''' <summary>
        ''' The station's log, shared by everything in this process that works on it, with the
        ''' station's settings read when it is first asked for; Nothing for a station the database
        ''' doesn't have.
        ''' </summary>
        Public Function GetSharedPlayoutLog(stationId As Integer, silentMode As Boolean) As MyriadLog
            If Not Stations.ContainsKey(stationId) Then Return Nothing
            Dim log As MyriadLog = Nothing
            If Not _PlayoutLogs.TryGetValue(stationId, log) Then
                Try
                    log = New MyriadLog(Me, stationId) With {.StationSettings = StationSettings.Read(Me, stationId)}
                Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is Newtonsoft.Json.JsonException
                    ReportError($"reading the settings of station {stationId}", ex, silentMode)
                    Return Nothing
                End Try
                _PlayoutLogs(stationId) = log
            End If
            Return log
        End Function

    End Class

End Namespace
