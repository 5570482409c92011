Namespace MyriadDatabaseCore6

    ''' <summary>
    ''' One item of a station's log.
    ''' </summary>
    Public Class LogItem
        Public Property ItemSequence As Long
        Public Property ItemType As MyriadCore6.MyriadItemTypes
        Public Property MediaId As Integer
        Public Property MediaItem As MediaItem
        Public Property Title As String = ""
        Public Property Artist As String = ""
        Public Property ReferenceDateTimeUtc As Date
        Public Property EstimatedStartDateTimeUtc As Date
        Public Property PlayedDateTime As Date
        Public Property ReferenceLength As TimeSpan?
        Public Property PlayedLength As TimeSpan?
        Public Property ActualLength As TimeSpan?
        Public Property HourStartDateTimeUtc As Date
        Public Property AdvertsMerged As Boolean
    End Class

End Namespace
