Namespace Common6

    Public Structure AppLogItemStruct
        Public Enum SourceTypeEnum
            General = 0
            Replication = 1
        End Enum
    End Structure

    ''' <summary>
    ''' A log file of an application's own (one a day in its folder), apart from the debug log.
    ''' </summary>
    Public Class AppLog

        <Flags>
        Public Enum FileFlags
            None = 0
            Primary = 1
            KeepOpen = 2
        End Enum

        Public Sub SetupLogging(folder As String, name As String, flags As FileFlags, startNow As Boolean)
            Throw New NotImplementedException()
        End Sub

        Public Sub Add(sourceType As AppLogItemStruct.SourceTypeEnum, text As String)
            Throw New NotImplementedException()
        End Sub

        Public Sub Add(sourceType As AppLogItemStruct.SourceTypeEnum, level As String, text As String)
            Throw New NotImplementedException()
        End Sub

    End Class

End Namespace
