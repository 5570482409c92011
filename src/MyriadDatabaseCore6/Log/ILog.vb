Namespace MyriadDatabaseCore6

    ''' <summary>
    ''' Why log hours are being scheduled or changed.
    ''' </summary>
    Public Enum ScheduleReasonEnum
        Unknown = 0
        Import = 1
        TimeChange = 2
    End Enum

    ''' <summary>
    ''' A station's log, and what it tells others when it changes. A class, not an interface,
    ''' because the program imports its members (Imports ...ILog), which VB allows only for classes.
    ''' </summary>
    Public MustInherit Class ILog

        Public Enum HoursChangeTypeEnum
            Unknown = 0
            Imported = 1
            Deleted = 2
            AdvertsChanged = 3
            Scheduled = 4
            AiVoiceLinkChanged = 5
        End Enum

        Public Enum ItemChangeTypeEnum
            Unknown = 0
            AiVoiceLinkChanged = 2
        End Enum

        Public Class LogHoursChangedEventArgs : Inherits EventArgs
            Public Property FirstHourUtc As Date
            Public Property LastHourUtc As Date
            Public Property ChangeType As HoursChangeTypeEnum
            Public Property IsReceivedMessage As Boolean

            Public Sub New()
            End Sub

            Public Sub New(firstHourUtc As Date, lastHourUtc As Date, changeType As HoursChangeTypeEnum)
                Me.FirstHourUtc = firstHourUtc
                Me.LastHourUtc = lastHourUtc
                Me.ChangeType = changeType
            End Sub
        End Class

        Public Class LogItemChangedEventArgs : Inherits EventArgs
            Public Property ItemSequence As Long
            Public Property ChangeType As ItemChangeTypeEnum
            Public Property LogItem As LogItem
            Public Property IsReceivedMessage As Boolean

            Public Sub New()
            End Sub

            Public Sub New(itemSequence As Long, changeType As ItemChangeTypeEnum, logItem As LogItem)
                Me.ItemSequence = itemSequence
                Me.ChangeType = changeType
                Me.LogItem = logItem
            End Sub
        End Class

        Public MustOverride ReadOnly Property StationId As Integer

    End Class

End Namespace
