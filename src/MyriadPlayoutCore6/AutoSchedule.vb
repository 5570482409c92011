Imports System.Data.SqlClient
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6

Namespace MyriadPlayoutCore6

    ''' <summary>
    ''' Schedules a station's music log for a range of hours: an hour gets the station's hour
    ''' template (StationSettings.HourTemplate), each slot filled from its category with the song of
    ''' that category least recently scheduled. A preset (the SchedulePresets table) says whether
    ''' hours that already hold items are kept.
    ''' </summary>
    Public Class AutoSchedule

        Public Class AutoScheduleParams
            Public Property StartDateUtc As Date
            Public Property EndDateUtc As Date
            Public Property AppCallback As IAppCallback
            Public Property SilentMode As Boolean
            Public Property Progress As ProgressClass
            ''' <summary>
            ''' Hours that hold items are kept, only empty ones scheduled; True unless a preset says
            ''' otherwise, so that no preset never replaces a log.
            ''' </summary>
            Public Property EmptyHoursOnly As Boolean = True

            Public Sub New(owner As Object, startDateUtc As Date, endDateUtc As Date, reason As ScheduleReasonEnum, hourTemplate As Object, preset As Object)
                Me.StartDateUtc = startDateUtc
                Me.EndDateUtc = endDateUtc
            End Sub
        End Class

        Public Class AutoScheduleResult : Inherits BooleanResult
            Public ReadOnly Property SchedulingResult As Boolean
                Get
                    Return IsSuccess
                End Get
            End Property
        End Class

        Public ReadOnly Property PlayoutLog As MyriadLog

        Public Sub New(database As MyriadDatabase, stationId As Integer, owner As Object)
            PlayoutLog = database.GetSharedPlayoutLog(stationId, True)
        End Sub

#Region "Presets"

        ''' <summary>
        ''' Takes the choices of the station's preset of that name; False when it has none such.
        ''' </summary>
        Public Async Function SetParamsFromSchedulePresetAsync(params As AutoScheduleParams, presetName As String, silentMode As Boolean) As Task(Of Boolean)
            If Await SetParamsFromPresetAsync(params, "PresetName = @value", presetName, silentMode) Then Return True
            params.Progress?.AddAction($"No preset {presetName}")
            Return False
        End Function

        ''' <summary>
        ''' Takes the choices of the station's default preset; False when it has none.
        ''' </summary>
        Public Function SetParamsFromDefaultSchedulePresetAsync(params As AutoScheduleParams, silentMode As Boolean) As Task(Of Boolean)
            Return SetParamsFromPresetAsync(params, "IsDefault = @value", True, silentMode)
        End Function

        Private Async Function SetParamsFromPresetAsync(params As AutoScheduleParams, condition As String, value As Object, silentMode As Boolean) As Task(Of Boolean)
            If PlayoutLog Is Nothing Then Return False
            Dim presets As List(Of (Name As String, EmptyHoursOnly As Boolean))
            Try
                Using connection As SqlConnection = PlayoutLog.MyriadDatabase.OpenConnection()
                    presets = Await ReadAsync(connection, $"SELECT PresetName, EmptyHoursOnly FROM SchedulePresets WHERE StationId = @station AND {condition} ORDER BY PresetName",
                                              Function(r) (r.GetString(0), r.GetBoolean(1)), "@station", PlayoutLog.StationId, "@value", value)
                End Using
            Catch ex As SqlException
                ReportError("reading the scheduling presets", ex, silentMode)
                Return False
            End Try
            If presets.Count = 0 Then Return False
            params.EmptyHoursOnly = presets(0).EmptyHoursOnly
            params.Progress?.AddAction($"Preset {presets(0).Name}: {If(params.EmptyHoursOnly, "empty hours only", "all hours")}")
            Return True
        End Function

#End Region

        ''' <summary>
        ''' Schedules each hour of the range that holds no items (or every one, as the params say),
        ''' replacing it with the template's items, and tells of the hours written as one change.
        ''' A slot takes, of its category's songs, the one least often in the range so far, then the
        ''' one least recently in the log (never first), so no song comes twice in the range while
        ''' its category has another and the songs take turns. A slot whose category has no songs
        ''' is passed over. Fails when the station has no template or no song in its categories.
        ''' </summary>
        Public Async Function AutoScheduleAsync(params As AutoScheduleParams, owner As Object) As Task(Of AutoScheduleResult)
            Dim result As New AutoScheduleResult
            If PlayoutLog Is Nothing Then Return Fail(params, result, "The station's log can't be opened")
            Dim slots = PlayoutLog.StationSettings.HourTemplate.Slots
            If slots.Count = 0 Then Return Fail(params, result, $"Station {PlayoutLog.StationId} has no hour template")

            Dim first = MyriadLog.GetSequenceWithHourStartIndex(params.StartDateUtc)
            Dim last = MyriadLog.GetSequenceWithLastIndex(params.EndDateUtc)
            Dim written As New List(Of Date)
            Dim kept = 0
            Try
                Dim songs As List(Of (Category As Integer, Song As LogItem))
                Dim lastScheduled As Dictionary(Of Integer, Long)
                Using connection As SqlConnection = PlayoutLog.MyriadDatabase.OpenConnection()
                    songs = Await ReadAsync(connection, "SELECT a.Value, m.MediaId, m.Title, m.Artist, m.ExternalReference, m.LengthMs FROM ItemAttributes a JOIN Media m ON m.MediaId = a.MediaId WHERE a.AttributesStationId = @attributes AND a.AttributeType = @category AND m.ItemType = @song",
                                            Function(r) (r.GetInt32(0), New LogItem With {.MediaId = r.GetInt32(1), .ItemType = MyriadItemTypes.Song, .Title = r.GetString(2),
                                                .Artist = SafeItem(r, "Artist", ""), .ExternalReference = SafeItem(r, "ExternalReference", ""), .ReferenceLength = TimeSpan.FromMilliseconds(r.GetInt32(5))}),
                                            "@attributes", PlayoutLog.MyriadDatabase.GetStationAttributesId(PlayoutLog.StationId), "@category", CInt(AttributeTypeInfo.AttributesTypeEnum.Category), "@song", CInt(MediaItemTypes.Song))
                    ' Hours of the range are left out: those replaced don't count, those kept are counted below.
                    lastScheduled = (Await ReadAsync(connection, "SELECT MediaId, MAX(ItemSequence) FROM LogItems WHERE StationId = @station AND MediaId > 0 AND ItemSequence NOT BETWEEN @first AND @last GROUP BY MediaId",
                                                     Function(r) (MediaId:=r.GetInt32(0), Sequence:=Convert.ToInt64(r.GetValue(1))), "@station", PlayoutLog.StationId, "@first", first, "@last", last)).
                                                     ToDictionary(Function(p) p.MediaId, Function(p) p.Sequence)
                End Using
                songs = songs.Where(Function(s) slots.Contains(s.Category)).ToList
                If songs.Count = 0 Then Return Fail(params, result, "No songs in the hour template's categories")

                Dim timesInRange As New Dictionary(Of Integer, Long)
                Dim filledItems = (Await PlayoutLog.ReadItemsAsync(first, last, "")).Where(Function(i) i.ItemType <> MyriadItemTypes.HourStart).ToList
                If params.EmptyHoursOnly Then
                    For Each item In filledItems.Where(Function(i) i.MediaId > 0)
                        timesInRange(item.MediaId) = ValueOf(timesInRange, item.MediaId) + 1
                        lastScheduled(item.MediaId) = Max(ValueOf(lastScheduled, item.MediaId), item.ItemSequence)
                    Next
                End If

                Dim hour = MyriadLog.GetHourFromSequence(first)
                Do While hour <= params.EndDateUtc
                    If params.EmptyHoursOnly AndAlso filledItems.Any(Function(i) i.HourStartDateTimeUtc = hour) Then
                        kept += 1
                    Else
                        Dim items As New List(Of LogItem)
                        Dim time = hour
                        For Each category In slots
                            Dim song = songs.Where(Function(s) s.Category = category).Select(Function(s) s.Song).OrderBy(Function(s) ValueOf(timesInRange, s.MediaId)).
                                ThenBy(Function(s) ValueOf(lastScheduled, s.MediaId)).ThenBy(Function(s) s.MediaId).FirstOrDefault
                            If song Is Nothing Then Continue For
                            timesInRange(song.MediaId) = ValueOf(timesInRange, song.MediaId) + 1
                            lastScheduled(song.MediaId) = MyriadLog.GetSequenceWithHourStartIndex(hour) + items.Count + 1
                            items.Add(New LogItem With {.ItemType = song.ItemType, .MediaId = song.MediaId, .Title = song.Title, .Artist = song.Artist,
                                      .ExternalReference = song.ExternalReference, .ReferenceLength = song.ReferenceLength, .ReferenceDateTimeUtc = time})
                            time += song.ReferenceLength.Value
                        Next
                        Await PlayoutLog.WriteHourAsync(hour, items, False)
                        written.Add(hour)
                    End If
                    hour = hour.AddHours(1)
                Loop
            Catch ex As SqlException
                ReportError("scheduling the log", ex, params.SilentMode)
                result.Exception = ex
                Return Fail(params, result, ex.Message)
            Finally
                PlayoutLog.RaiseHoursChanged(written, ILog.HoursChangeTypeEnum.Scheduled)
            End Try
            params.Progress?.AddAction($"{written.Count} hours scheduled, {kept} kept")
            result.Result = True
            Return result
        End Function

        Private Shared Function ValueOf(values As Dictionary(Of Integer, Long), mediaId As Integer) As Long
            Dim value As Long
            values.TryGetValue(mediaId, value)
            Return value
        End Function

        Private Shared Function Fail(params As AutoScheduleParams, result As AutoScheduleResult, message As String) As AutoScheduleResult
            params.Progress?.AddAction(message)
            result.FailMessage = message
            Return result
        End Function

    End Class

End Namespace
