Namespace MyriadCore6

    ''' <summary>
    ''' The kinds of item a log holds.
    ''' </summary>
    Public Enum MyriadItemTypes
        Unknown = 0
        Song = 1
        Link = 2
        Advert = 3
        VoiceLink = 4
        HourStart = 5
        AdvertBreak = 6
        RecordingAd = 7
        AiVoiceLink = 8
        Note = 9
    End Enum

    <Flags>
    Public Enum LogItemAdditionalInfoEnum
        None = 0
        MediaItem = 1
        All = MediaItem
    End Enum

    Public Enum ClientApplicationTypeEnum
        Unknown = 0
        MyriadCommandLine = 2
    End Enum

End Namespace

Namespace MyriadCore6.ServiceMessaging

    ''' <summary>
    ''' A topic that messages are sent on: what it is about and which one (e.g. a station id).
    ''' </summary>
    Public Class TopicStructure
        Public Enum TopicEnum
            Unknown = 0
            DatabaseMaintenance = 1
            StationId = 2
            Log = 3
        End Enum

        Public Property Topic As TopicEnum
        Public Property TopicReference As String = ""

        Public Sub New()
        End Sub

        Public Sub New(topic As TopicEnum, topicReference As String)
            Me.Topic = topic
            Me.TopicReference = topicReference
        End Sub
    End Class

End Namespace
