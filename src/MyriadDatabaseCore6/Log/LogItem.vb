Namespace MyriadDatabaseCore6

    ''' <summary>
    ''' One item of a station's log. It carries its own title, artist and length, so the log is read
    ''' and written without the media library; MediaItem is filled only where a caller needs it.
    ''' </summary>
    Public Class LogItem
        Public Property ItemSequence As Long
        Public Property ItemType As MyriadCore6.MyriadItemTypes
        Public Property MediaId As Integer
        Public Property MediaItem As MediaItem
        ''' <summary>The media's reference in another system, e.g. a traffic system's advert code.</summary>
        Public Property ExternalReference As String = ""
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
        ''' <summary>When the item's hour was last written (UTC); MinValue when not known.</summary>
        Public Property EditedDateUtc As Date

        ''' <summary>
        ''' An advert that sits in a break: booked (Advert) or to be recorded (RecordingAd).
        ''' </summary>
        Public ReadOnly Property IsAdvert As Boolean
            Get
                Return ItemType = MyriadCore6.MyriadItemTypes.Advert OrElse ItemType = MyriadCore6.MyriadItemTypes.RecordingAd
            End Get
        End Property
    End Class

End Namespace
