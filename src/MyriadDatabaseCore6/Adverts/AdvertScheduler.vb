Namespace MyriadDatabaseCore6.Adverts

    Public Class AdvertScheduleParams
        Public Property StartDateUtc As Date
        Public Property EndDateUtc As Date
        Public Property StationId As Integer
        Public Property Reason As ScheduleReasonEnum
        Public Property AdvertsLockedBeforeDateTimeUtc As Date

        Public Sub New(startDateUtc As Date, endDateUtc As Date, stationId As Integer, reason As ScheduleReasonEnum)
            Me.StartDateUtc = startDateUtc
            Me.EndDateUtc = endDateUtc
            Me.StationId = stationId
            Me.Reason = reason
        End Sub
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

        Public Function ScheduleAdvertsAsync(owner As Object) As Task(Of BooleanResult) Implements IAdvertScheduler.ScheduleAdvertsAsync
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
