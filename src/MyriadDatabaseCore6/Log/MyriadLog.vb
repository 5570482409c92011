Namespace MyriadDatabaseCore6

    ''' <summary>
    ''' A station's log in the playout database: hours of items, addressed by sequence.
    ''' </summary>
    Partial Public Class MyriadLog : Inherits ILog

        Public Enum ImportLogReportingEnum
            None = 0
            [Partial] = 1
            Full = 2
        End Enum

        Public Class ImportLogParams
            Public Property StartDateUtc As Date
            Public Property EndDateUtc As Date
            Public Property OverwriteExisting As Boolean
            Public Property Reporting As ImportLogReportingEnum
            Public Property Progress As ProgressClass
            Public Property Reason As ScheduleReasonEnum
        End Class

        Public Class MergeAdvertLogsParams
            Public Property StartDateUtc As Date
            Public Property EndDateUtc As Date
            Public Property MarkHoursMerged As Boolean
            Public Property AdvertLogFile As String
            Public Property Reason As ScheduleReasonEnum
            Public Property OverWriteExistingBreaks As Boolean

            Public Sub New(startDateUtc As Date, endDateUtc As Date, markHoursMerged As Boolean, advertLogFile As String, reason As ScheduleReasonEnum)
                Me.StartDateUtc = startDateUtc
                Me.EndDateUtc = endDateUtc
                Me.MarkHoursMerged = markHoursMerged
                Me.AdvertLogFile = advertLogFile
                Me.Reason = reason
            End Sub
        End Class

        Public Class MergeAdvertLogResult : Inherits BooleanResult
            Public Property TotalBreaksFound As Integer
            Public Property TotalAdvertsMerged As Integer

            Public ReadOnly Property Success As Boolean
                Get
                    Return IsSuccess
                End Get
            End Property
        End Class

        Public Class DeleteHoursParams
            Public Enum DeleteHoursReasonEnum
                Unknown = 0
                Remove = 1
                Housekeeping = 2
                Overwrite = 3
            End Enum

            Public Property FirstHourUtc As Date
            Public Property LastHourUtc As Date
            Public Property Reason As DeleteHoursReasonEnum
        End Class

        Public Class RemoveAdvertsParams
            Public Property StartDateUtc As Date
            Public Property EndDateUtc As Date
            Public Property MarkHoursUnmerged As Boolean
            Public Property AdvertMediaIds As List(Of Integer)
            Public Property Reason As ScheduleReasonEnum

            Public Sub New(startDateUtc As Date, endDateUtc As Date, markHoursUnmerged As Boolean, advertMediaIds As List(Of Integer), reason As ScheduleReasonEnum)
                Me.StartDateUtc = startDateUtc
                Me.EndDateUtc = endDateUtc
                Me.MarkHoursUnmerged = markHoursUnmerged
                Me.AdvertMediaIds = advertMediaIds
                Me.Reason = reason
            End Sub
        End Class

        Public Class RemoveAdvertsResult : Inherits BooleanResult
            Public Property AdvertsRemoved As Integer

            Public ReadOnly Property Success As Boolean
                Get
                    Return IsSuccess
                End Get
            End Property
        End Class

        Public Class AiVoiceLinkResult : Inherits BooleanResult
            Public Property LogItem As LogItem
            Public Property ChangedItems As New List(Of LogItem)
        End Class

        Public Event HoursChangedEvent(sender As ILog, e As ILog.LogHoursChangedEventArgs)

        Public ReadOnly Property MyriadDatabase As MyriadDatabase
        Private ReadOnly _StationId As Integer

        Public Overrides ReadOnly Property StationId As Integer
            Get
                Return _StationId
            End Get
        End Property
        Public Property StationSettings As StationSettings

        Public Sub New(database As MyriadDatabase, stationId As Integer)
            MyriadDatabase = database
            _StationId = stationId
        End Sub

        Public Shared Function GetSequenceWithHourStartIndex(hourUtc As Date) As Long
            Throw New NotImplementedException()
        End Function

        Public Shared Function GetSequenceWithLastIndex(hourUtc As Date) As Long
            Throw New NotImplementedException()
        End Function

        Public Function ReadItems(firstSequence As Long, lastSequence As Long, additionalInfo As MyriadCore6.LogItemAdditionalInfoEnum, filter As String, silentMode As Boolean) As List(Of LogItem)
            Throw New NotImplementedException()
        End Function

        Public Function ReadHourStartItemsAsync(firstHourUtc As Date, lastHourUtc As Date, filter As String, silentMode As Boolean) As Task(Of List(Of LogItem))
            Throw New NotImplementedException()
        End Function

        Public Function ImportLogAsync(params As ImportLogParams) As Task(Of BooleanResult)
            Throw New NotImplementedException()
        End Function

        Public Function MergeAdvertLogAsync(params As MergeAdvertLogsParams, reporting As ImportLogReportingEnum, progress As ProgressClass) As Task(Of MergeAdvertLogResult)
            Throw New NotImplementedException()
        End Function

        Public Function DeleteHoursAsync(params As DeleteHoursParams, reporting As ImportLogReportingEnum, progress As ProgressClass) As Task(Of Boolean)
            Throw New NotImplementedException()
        End Function

        Public Function RemoveAdvertsAsync(params As RemoveAdvertsParams, progress As ProgressItem, silentMode As Boolean) As Task(Of RemoveAdvertsResult)
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace

Namespace MyriadDatabaseCore6

    Partial Public Class MyriadDatabase

        ''' <summary>
        ''' The station's log, shared by everything in this process that works on it; Nothing for a
        ''' station the database doesn't have.
        ''' </summary>
        Public Function GetSharedPlayoutLog(stationId As Integer, silentMode As Boolean) As MyriadLog
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
