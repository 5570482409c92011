Imports GaldeLio.Directory6

Namespace MyriadDatabaseCore6

    ''' <summary>
    ''' Generates the spoken links of a station's log: one log item, or every link in a range of
    ''' hours.
    ''' </summary>
    Public Class GenerateAiVoiceLinksMyriadTask

        Public Class GenerateAiVoiceLinksTaskParams
            Public Enum GenerateModeEnum
                LogItem = 0
                LogHours = 1
            End Enum

            Public Property StationId As Integer
            Public Property GenerateMode As GenerateModeEnum
            Public Property LogReference As Long
            Public Property StartDateUtc As Date
            Public Property EndDateUtc As Date
        End Class

        Public ReadOnly Property Database As MyriadDatabase
        Public ReadOnly Property DirectoryDatabase As DirectoryDatabase
        Public Property Progress As ProgressClassTracker
        Public Property TaskResult As OperationResult

        Public Sub New(owner As Object, database As MyriadDatabase, directoryDatabase As DirectoryDatabase)
            Me.Database = database
            Me.DirectoryDatabase = directoryDatabase
        End Sub

        Public Function PrepareTaskAsync(params As GenerateAiVoiceLinksTaskParams, owner As Object) As Task(Of BooleanResult)
            Throw New NotImplementedException()
        End Function

        Public Function StartTask() As BooleanResult
            Throw New NotImplementedException()
        End Function

        Public ReadOnly Property GetTaskWorkload As Task
            Get
                Throw New NotImplementedException()
            End Get
        End Property

    End Class

End Namespace
