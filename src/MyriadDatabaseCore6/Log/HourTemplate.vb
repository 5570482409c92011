Namespace MyriadDatabaseCore6

    Partial Public Class StationSettings
        ''' <summary>The hour that ScheduleLog fills, e.g. {"HourTemplate":{"Slots":[1,2,1,2]}}.</summary>
        Public Property HourTemplate As New HourTemplateSettings

        Public Class HourTemplateSettings
            ''' <summary>One slot an item of the hour, in order: the category (ItemAttributes type 1) it is filled from.</summary>
            Public Property Slots As New List(Of Integer)
        End Class
    End Class

    Partial Public Class MyriadLog
        ''' <summary>
        ''' Tells of the hours the scheduler wrote through WriteHourAsync, as one change.
        ''' </summary>
        Friend Sub RaiseHoursScheduled(hoursUtc As List(Of Date))
            RaiseHoursChanged(hoursUtc, HoursChangeTypeEnum.Scheduled)
        End Sub
    End Class

End Namespace
