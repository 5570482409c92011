Namespace MyriadDatabaseCore6

    ''' <summary>
    ''' A log file on disk: the items of a period, read and written in one of the log formats.
    ''' </summary>
    Public Class ScheduledLogFile

        <Flags>
        Public Enum SaveLogFileTypeEnum
            Prime = 1
            Xml = 2
        End Enum

        Public Enum LoadPeriodEnum
            Unknown = 0
            Day = 1
            Hour = 2
        End Enum

        Public Property LogItems As New List(Of LogItem)

        Public Sub New()
        End Sub

        Public Sub New(database As MyriadDatabase, stationId As Integer, useExternalReference As Boolean, progress As ProgressClass)
            Throw New NotImplementedException()
        End Sub

        Public Sub AddLogItem(logItem As LogItem, readMediaItem As Boolean, includeAll As Boolean, renumber As Boolean)
            Throw New NotImplementedException()
        End Sub

        Public Function SaveLogItemsToFile(fileName As String, dateUtc As Date, append As Boolean, fileType As SaveLogFileTypeEnum, silentMode As Boolean) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function LoadFileAsync(fileName As String, logDate As Date, silentMode As Boolean, period As LoadPeriodEnum, hourOffset As Single) As Task(Of Boolean)
            Throw New NotImplementedException()
        End Function

    End Class

    ''' <summary>
    ''' A station's settings, kept in the playout database's settings table under the station.
    ''' </summary>
    Public Class StationSettings
        Public Property MainLogs As New LogFileSettings
        Public Property AdvertLogs As New LogFileSettings
        Public Property Scheduling As New SchedulingSettings

        Public Class LogFileSettings
            Public Property IsImportEnabled As Boolean
            Public Property FilePath As String = ""
            Public Property UseUTCForFilenames As Boolean

            Public ReadOnly Property HasFilePath As Boolean
                Get
                    Return FilePath > ""
                End Get
            End Property

            Public Function GetFilenames(logDate As Date) As List(Of String)
                Throw New NotImplementedException()
            End Function

            Public Function GetRelatedFilenames(logDate As Date) As List(Of String)
                Throw New NotImplementedException()
            End Function
        End Class

        Public Class SchedulingSettings
            Public Property ScheduleAdverts As Boolean
        End Class
    End Class

End Namespace
