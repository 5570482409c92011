Namespace MyriadDatabaseCore6

    Partial Public Class StationSettings

        ''' <summary>
        ''' The settings last read for each station in this process, for code that is given only
        ''' a station id (AdvertScheduleParams).
        ''' </summary>
        Friend Shared ReadOnly ReadByStation As New Dictionary(Of Integer, StationSettings)

        Partial Public Class SchedulingSettings
            ''' <summary>
            ''' The advert scheduler leaves alone the hours that start before now plus this many
            ''' hours (0: the hours already started); none (the default): no lock.
            ''' </summary>
            Public Property AdvertsLockHours As Double?
        End Class

    End Class

    Partial Public Class MyriadLog

        ''' <summary>
        ''' Replaces each of the hours with its items, marked merged, and tells of the change once.
        ''' </summary>
        Public Async Function WriteAdvertHoursAsync(hours As Dictionary(Of Date, List(Of LogItem)), progress As ProgressItem) As Task
            Dim done = 0
            For Each logHour In hours
                Await WriteHourAsync(logHour.Key, logHour.Value, True)
                done += 1
                progress?.SetProgress(done, hours.Count)
            Next
            RaiseHoursChanged(hours.Keys.ToList, HoursChangeTypeEnum.AdvertsChanged)
        End Function

    End Class

End Namespace
