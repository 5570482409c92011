Imports System.IO
Imports System.Net
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6
Imports Newtonsoft.Json.Linq

Namespace MyriadDatabaseCore6

    ''' <summary>
    ''' Generates the spoken links of a station's log: one log item, or every link in a range of
    ''' hours. Each AI voice link item gets words from the AI voice service (told the songs either
    ''' side of it and the station's name) spoken as audio, which is imported as a new VoiceLink
    ''' media item that the log item then plays.
    ''' </summary>
    Public Class GenerateAiVoiceLinksMyriadTask

        Public Class GenerateAiVoiceLinksTaskParams
            Public Enum GenerateModeEnum
                LogItem = 0
                LogHours = 1
            End Enum

            Public Property StationId As Integer
            Public Property GenerateMode As GenerateModeEnum
            Public Property LogReference As Long
            Public Property StartDateUtc As Date
            Public Property EndDateUtc As Date
        End Class

        Public ReadOnly Property Database As MyriadDatabase
        Public Property Progress As ProgressClassTracker
        Public Property TaskResult As OperationResult

        Private _Params As GenerateAiVoiceLinksTaskParams
        Private _Log As MyriadLog
        Private _Workload As Task

        Public Sub New(owner As Object, database As MyriadDatabase, directoryDatabase As DirectoryDatabase)
            Me.Database = database
        End Sub

        ''' <summary>
        ''' Checks that the station exists and, for one item, that the reference is an AI voice link
        ''' of its log, so that a wrong request fails before anything is asked of the service.
        ''' </summary>
        Public Async Function PrepareTaskAsync(params As GenerateAiVoiceLinksTaskParams, owner As Object) As Task(Of BooleanResult)
            _Log = Database.GetSharedPlayoutLog(params.StationId, True)
            If _Log Is Nothing Then Return New BooleanResult($"Could not find station {params.StationId}")
            If params.GenerateMode = GenerateAiVoiceLinksTaskParams.GenerateModeEnum.LogItem Then
                Try
                    Dim item = (Await _Log.ReadItemsAsync(params.LogReference, params.LogReference, "")).FirstOrDefault
                    If item Is Nothing OrElse item.ItemType <> MyriadItemTypes.AiVoiceLink Then
                        Return New BooleanResult($"Log item {params.LogReference} of station {params.StationId} is not an AI voice link")
                    End If
                Catch ex As SqlClient.SqlException
                    Return New BooleanResult(ReportError("reading the log", ex, True), ex)
                End Try
            End If
            _Params = params
            Progress = New ProgressClassTracker("Generating AI voice links")
            Return New BooleanResult(True)
        End Function

        Public Function StartTask() As BooleanResult
            If _Params Is Nothing Then Return New BooleanResult("The task was not prepared")
            _Workload = Task.Run(Function() RunAsync())
            Return New BooleanResult(True)
        End Function

        Public ReadOnly Property GetTaskWorkload As Task
            Get
                Return _Workload
            End Get
        End Property

        ''' <summary>
        ''' Generates the links hour by hour: each hour is read, its links are made in order (a link
        ''' whose length changes moves the later items of the hour, which become ChangedItems) and
        ''' the hour is written back once. The first failure ends the task; hours already written stay.
        ''' </summary>
        Private Async Function RunAsync() As Task
            Dim result As New MyriadLog.AiVoiceLinkResult With {.Result = True}
            Dim count = 0
            Try
                Dim links As List(Of Long)
                If _Params.GenerateMode = GenerateAiVoiceLinksTaskParams.GenerateModeEnum.LogItem Then
                    links = New List(Of Long) From {_Params.LogReference}
                Else
                    links = (Await _Log.ReadItemsAsync(MyriadLog.GetSequenceWithHourStartIndex(_Params.StartDateUtc), MyriadLog.GetSequenceWithLastIndex(_Params.EndDateUtc), "AiVoiceLink")).Select(Function(i) i.ItemSequence).ToList
                End If
                For Each hourLinks In links.GroupBy(Function(s) s \ MyriadLog.ItemsPerHour)
                    Dim hourStart = hourLinks.Key * MyriadLog.ItemsPerHour
                    Dim items = Await _Log.ReadItemsAsync(hourStart, hourStart + MyriadLog.ItemsPerHour - 1, "")
                    Dim generated = 0
                    For Each sequence In hourLinks
                        Dim index = items.FindIndex(Function(i) i.ItemSequence = sequence)
                        Dim failure = Await GenerateLinkAsync(items, index, result.ChangedItems)
                        If failure > "" Then
                            result.FailMessage = failure
                            Exit For
                        End If
                        result.LogItem = items(index)
                        generated += 1
                        Progress.AddAction($"Link {sequence}: media item {items(index).MediaId}")
                    Next
                    count += generated
                    If generated > 0 Then
                        Dim hour = MyriadLog.GetHourFromSequence(hourStart)
                        Await _Log.WriteHourAsync(hour, items, items.Any(Function(i) i.ItemType = MyriadItemTypes.HourStart AndAlso i.AdvertsMerged))
                        _Log.RaiseHoursChanged(New List(Of Date) From {hour}, ILog.HoursChangeTypeEnum.AiVoiceLinkChanged)
                    End If
                    If result.FailMessage > "" Then Exit For
                Next
                Progress.AddAction($"{count} AI voice links generated")
            Catch ex As Exception
                result = New MyriadLog.AiVoiceLinkResult With {.FailMessage = ReportError("generating AI voice links", ex, True), .Exception = ex}
            End Try
            TaskResult = result
        End Function

        ''' <summary>
        ''' Asks the service for the words and speech of items(index), imports the speech as a new
        ''' VoiceLink media item and points the log item at it; "" when done, else why not.
        ''' </summary>
        Private Async Function GenerateLinkAsync(items As List(Of LogItem), index As Integer, changedItems As List(Of LogItem)) As Task(Of String)
            Dim link = items(index)
            Dim settings = _Log.StationSettings.AiVoice
            ' The songs either side are what the link talks about.
            Dim request As New JObject From {
                {"station", Database.Stations(_Params.StationId).StationName},
                {"previous", Describe(items.Take(index).LastOrDefault(Function(i) i.ItemType = MyriadItemTypes.Song))},
                {"next", Describe(items.Skip(index + 1).FirstOrDefault(Function(i) i.ItemType = MyriadItemTypes.Song))}}
            Dim reply As JObject
            Try
                Using client As New WebClient With {.Encoding = Text.Encoding.UTF8}
                    client.Headers(HttpRequestHeader.ContentType) = "application/json"
                    reply = JObject.Parse(Await client.UploadStringTaskAsync(New Uri(New Uri(settings.ServiceAddress), "voicelink"), request.ToString))
                End Using
            Catch ex As WebException
                Return ReportError($"asking the AI voice service at {settings.ServiceAddress} for a link", ex, True)
            End Try

            Dim speech = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".wav")
            Dim media As New MediaItem With {.MediaId = FindFreeMediaId(), .ItemType = MediaItemTypes.VoiceLink, .Title = Left(CStr(reply("text")), 200)}
            Dim stored As MyriadMedia.ImportMediaFileResult
            Try
                File.WriteAllBytes(speech, Convert.FromBase64String(CStr(reply("audio"))))
                stored = Await Database.Media.StoreMediaFileAsync(media, speech, "", False, True)
            Finally
                File.Delete(speech)
            End Try
            If Not stored.IsSuccess Then Return stored.FailOrExceptionMessage

            Dim shift = media.Length - If(link.ReferenceLength, TimeSpan.Zero)
            link.MediaId = media.MediaId
            link.Title = media.Title
            link.ReferenceLength = media.Length
            If shift <> TimeSpan.Zero Then
                For Each later In items.Skip(index + 1)
                    later.ReferenceDateTimeUtc += shift
                    If Not changedItems.Contains(later) Then changedItems.Add(later)
                Next
            End If
            Return ""
        End Function

        Private Shared Function Describe(item As LogItem) As JToken
            If item Is Nothing Then Return JValue.CreateNull
            Return New JObject From {{"title", item.Title}, {"artist", item.Artist}}
        End Function

        ''' <summary>
        ''' The highest media id that holds no item, so that generated links stay at the top of the
        ''' library, away from the ids that items are usually given.
        ''' </summary>
        Private Function FindFreeMediaId() As Integer
            Dim used As New HashSet(Of Integer)(Database.Media.ReadIdsInUse(1, Database.MaxMediaId, False, Nothing, Nothing, True))
            For id = Database.MaxMediaId To 1 Step -1
                If Not used.Contains(id) Then Return id
            Next
            Throw New InvalidOperationException("The media library has no free media id")
        End Function

    End Class

    Partial Public Class StationSettings
        Public Property AiVoice As New AiVoiceSettings

        Public Class AiVoiceSettings
            ''' <summary>The AI voice service, which is asked at ServiceAddress/voicelink.</summary>
            Public Property ServiceAddress As String = "http://127.0.0.1:14350/"
        End Class
    End Class

End Namespace
