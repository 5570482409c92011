Imports System.Data.SqlClient
Imports GaldeLio.MyriadCore6

Namespace MyriadDatabaseCore6.Adverts

    Public Class AdvertScheduleParams
        Public Property StartDateUtc As Date
        Public Property EndDateUtc As Date
        Public Property StationId As Integer
        ''' <summary>Hours starting before this are left as they are; Date.MinValue: no lock.</summary>
        Public Property AdvertsLockedBeforeDateTimeUtc As Date

        ''' <summary>
        ''' The lock is taken here from the station's settings (as last read in this process), so
        ''' that the caller can move it before the scheduler runs.
        ''' </summary>
        Public Sub New(startDateUtc As Date, endDateUtc As Date, stationId As Integer, reason As ScheduleReasonEnum)
            Me.StartDateUtc = startDateUtc
            Me.EndDateUtc = endDateUtc
            Me.StationId = stationId
            Dim settings As StationSettings = Nothing
            Dim lockHours = If(StationSettings.ReadByStation.TryGetValue(stationId, settings), settings.Scheduling.AdvertsLockHours, Nothing)
            If lockHours.HasValue Then AdvertsLockedBeforeDateTimeUtc = Date.UtcNow.AddHours(lockHours.Value)
        End Sub
    End Class

    ''' <summary>
    ''' A row of AdvertBookings with its media item's titling and length: the advert plays
    ''' PlaysPerDay times a day from FirstDay to LastDay, in the hours FirstHour to LastHour (local).
    ''' </summary>
    Public Class AdvertBooking
        Public Property MediaId As Integer
        Public Property FirstDay As Date
        Public Property LastDay As Date
        Public Property FirstHour As Integer
        Public Property LastHour As Integer = 23
        Public Property PlaysPerDay As Integer
        Public Property Title As String = ""
        Public Property Artist As String = ""
        Public Property ExternalReference As String = ""
        Public Property Length As TimeSpan
    End Class

    Public Interface IAdvertScheduler
        Property CurrentProgress As ProgressItem
        Property SingleProgress As ProgressItem
        Function ScheduleAdvertsAsync(owner As Object) As Task(Of BooleanResult)
    End Interface

    ''' <summary>
    ''' Places the booked adverts into the breaks of a station's log.
    ''' </summary>
    Public Class AdvertScheduler : Implements IAdvertScheduler

        Public ReadOnly Property Database As MyriadDatabase
        Public ReadOnly Property Params As AdvertScheduleParams
        Public Property CurrentProgress As ProgressItem Implements IAdvertScheduler.CurrentProgress
        Public Property SingleProgress As ProgressItem Implements IAdvertScheduler.SingleProgress

        Public Sub New(database As MyriadDatabase, params As AdvertScheduleParams)
            Me.Database = database
            Me.Params = params
        End Sub

        ''' <summary>
        ''' Rebuilds the breaks of the log's hours in the range that start at or after the lock:
        ''' their adverts are replaced by the bookings' plays (PlaceBookings) and the hours are
        ''' marked merged. Whole local days are read, so that a booking's plays in the day's other
        ''' hours (locked, or outside the range) count toward its plays a day.
        ''' </summary>
        Public Async Function ScheduleAdvertsAsync(owner As Object) As Task(Of BooleanResult) Implements IAdvertScheduler.ScheduleAdvertsAsync
            Dim log = Database.GetSharedPlayoutLog(Params.StationId, True)
            If log Is Nothing Then Return New BooleanResult($"There is no station {Params.StationId}.")
            Try
                Dim firstHour = Params.StartDateUtc.ToLocalTime.Date.ToUniversalTime
                Dim lastHour = Params.EndDateUtc.ToLocalTime.Date.AddHours(23).ToUniversalTime
                Dim hours = (Await log.ReadItemsAsync(MyriadLog.GetSequenceWithHourStartIndex(firstHour), MyriadLog.GetSequenceWithLastIndex(lastHour), "")).GroupBy(Function(i) i.HourStartDateTimeUtc).ToList
                Dim isOpen = Function(hour As Date) hour.AddHours(1) > Params.StartDateUtc AndAlso hour <= Params.EndDateUtc AndAlso hour >= Params.AdvertsLockedBeforeDateTimeUtc
                Dim openHours = hours.Where(Function(h) isOpen(h.Key)).ToDictionary(Function(h) h.Key, Function(h) h.Where(Function(i) Not i.IsAdvert AndAlso i.ItemType <> MyriadItemTypes.HourStart).ToList)
                Dim fixedAdverts = hours.Where(Function(h) Not isOpen(h.Key)).SelectMany(Function(h) h).Where(Function(i) i.IsAdvert).ToList
                Dim breaks = openHours.Values.SelectMany(Function(h) h).Where(Function(i) i.ItemType = MyriadItemTypes.AdvertBreak).ToList
                Dim placed = PlaceBookings(Await ReadBookingsAsync(), breaks, fixedAdverts)

                Dim written = openHours.ToDictionary(Function(h) h.Key, Function(h) h.Value.SelectMany(Function(i) WithAdverts(i, placed)).ToList)
                Dim done = 0
                For Each logHour In written
                    Await log.WriteHourAsync(logHour.Key, logHour.Value, True)
                    done += 1
                    SingleProgress?.SetProgress(done, written.Count)
                Next
                log.RaiseHoursChanged(written.Keys.ToList, ILog.HoursChangeTypeEnum.AdvertsChanged)
                If CurrentProgress IsNot Nothing Then CurrentProgress.Caption = $"{placed.Values.Sum(Function(b) b.Count)} adverts in {breaks.Count} breaks, {written.Count} hours"
                Return New BooleanResult(True)
            Catch ex As SqlException
                Dim text = ReportError("scheduling adverts", ex, True)
                If CurrentProgress IsNot Nothing Then CurrentProgress.Caption = text
                Return New BooleanResult(text, ex)
            End Try
        End Function

        ''' <summary>
        ''' For each local day of the breaks, each booking of that day gets its plays a day (less
        ''' its plays among fixedAdverts that day) spread evenly over the day's breaks within its
        ''' hours, at most one in a break; when the breaks are fewer than the plays, each gets one.
        ''' Returns the bookings placed in each break, in the bookings' order.
        ''' </summary>
        Public Shared Function PlaceBookings(bookings As List(Of AdvertBooking), breaks As List(Of LogItem), fixedAdverts As List(Of LogItem)) As Dictionary(Of LogItem, List(Of AdvertBooking))
            Dim placed = breaks.ToDictionary(Function(b) b, Function(b) New List(Of AdvertBooking))
            For Each breakDay In breaks.GroupBy(Function(b) b.ReferenceDateTimeUtc.ToLocalTime.Date)
                For Each booking In bookings.Where(Function(b) b.FirstDay.Date <= breakDay.Key AndAlso breakDay.Key <= b.LastDay.Date)
                    Dim candidates = breakDay.Where(Function(b) b.ReferenceDateTimeUtc.ToLocalTime.Hour >= booking.FirstHour AndAlso b.ReferenceDateTimeUtc.ToLocalTime.Hour <= booking.LastHour).ToList
                    Dim plays = booking.PlaysPerDay - fixedAdverts.Where(Function(a) a.MediaId = booking.MediaId AndAlso a.ReferenceDateTimeUtc.ToLocalTime.Date = breakDay.Key).Count
                    plays = Min(plays, candidates.Count)
                    ' The k-th play goes to the middle of the k-th of plays equal shares of the
                    ' breaks; shares are at least one break wide, so no break is taken twice.
                    For k = 0 To plays - 1
                        placed(candidates((2 * k + 1) * candidates.Count \ (2 * plays))).Add(booking)
                    Next
                Next
            Next
            Return placed
        End Function

        ''' <summary>
        ''' The item, and when it is a break its placed adverts, one after another from its time.
        ''' </summary>
        Private Shared Iterator Function WithAdverts(item As LogItem, placed As Dictionary(Of LogItem, List(Of AdvertBooking))) As IEnumerable(Of LogItem)
            Yield item
            If Not placed.ContainsKey(item) Then Return
            Dim time = item.ReferenceDateTimeUtc
            For Each booking In placed(item)
                Yield New LogItem With {.ItemType = MyriadItemTypes.Advert, .MediaId = booking.MediaId, .Title = booking.Title, .Artist = booking.Artist,
                                        .ExternalReference = booking.ExternalReference, .ReferenceDateTimeUtc = time, .ReferenceLength = booking.Length}
                time += booking.Length
            Next
        End Function

        ''' <summary>
        ''' The station's bookings whose media item exists, in the order they were made.
        ''' </summary>
        Private Async Function ReadBookingsAsync() As Task(Of List(Of AdvertBooking))
            Using connection As SqlConnection = Database.OpenConnection()
                Return Await ReadAsync(connection, "SELECT b.MediaId, b.FirstDay, b.LastDay, b.FirstHour, b.LastHour, b.PlaysPerDay, m.Title, m.Artist, m.ExternalReference, m.LengthMs FROM AdvertBookings b INNER JOIN Media m ON m.MediaId = b.MediaId WHERE b.StationId = @station ORDER BY b.BookingId",
                                       Function(r) New AdvertBooking With {.MediaId = r.GetInt32(0), .FirstDay = r.GetDateTime(1), .LastDay = r.GetDateTime(2), .FirstHour = r.GetInt32(3), .LastHour = r.GetInt32(4),
                                                                          .PlaysPerDay = r.GetInt32(5), .Title = r.GetString(6), .Artist = SafeItem(r, "Artist", ""),
                                                                          .ExternalReference = SafeItem(r, "ExternalReference", ""), .Length = TimeSpan.FromMilliseconds(r.GetInt32(9))},
                                       "@station", Params.StationId)
            End Using
        End Function

    End Class

End Namespace
