Namespace MyriadDatabaseCore6

    Partial Public Class StationSettings
        ''' <summary>The hour that ScheduleLog fills, e.g. {"HourTemplate":{"Slots":[1,2,1,2]}}.</summary>
        Public Property HourTemplate As New HourTemplateSettings

        Public Class HourTemplateSettings
            ''' <summary>One slot an item of the hour, in order: the category (ItemAttributes type 1) it is filled from.</summary>
            Public Property Slots As New List(Of Integer)
        End Class
    End Class

End Namespace
