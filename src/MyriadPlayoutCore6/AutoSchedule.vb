Imports GaldeLio.MyriadDatabaseCore6

Namespace MyriadPlayoutCore6

    ''' <summary>
    ''' Schedules a station's music log for a range of hours.
    ''' </summary>
    Public Class AutoSchedule

        Public Class AutoScheduleParams
            Public Property StartDateUtc As Date
            Public Property EndDateUtc As Date
            Public Property Reason As ScheduleReasonEnum
            Public Property AppCallback As IAppCallback
            Public Property SilentMode As Boolean
            Public Property Progress As ProgressClass

            Public Sub New(owner As Object, startDateUtc As Date, endDateUtc As Date, reason As ScheduleReasonEnum, hourTemplate As Object, preset As Object)
                Me.StartDateUtc = startDateUtc
                Me.EndDateUtc = endDateUtc
                Me.Reason = reason
            End Sub
        End Class

        Public Class AutoScheduleResult : Inherits BooleanResult
            Public ReadOnly Property SchedulingResult As Boolean
                Get
                    Return IsSuccess
                End Get
            End Property
        End Class

        Public ReadOnly Property PlayoutLog As MyriadLog

        Public Sub New(database As MyriadDatabase, stationId As Integer, owner As Object)
            PlayoutLog = database.GetSharedPlayoutLog(stationId, True)
        End Sub

        Public Function SetParamsFromSchedulePresetAsync(params As AutoScheduleParams, presetName As String, silentMode As Boolean) As Task(Of Boolean)
            Throw New NotImplementedException()
        End Function

        Public Function SetParamsFromDefaultSchedulePresetAsync(params As AutoScheduleParams, silentMode As Boolean) As Task(Of Boolean)
            Throw New NotImplementedException()
        End Function

        Public Function AutoScheduleAsync(params As AutoScheduleParams, owner As Object) As Task(Of AutoScheduleResult)
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
