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

End Namespace
