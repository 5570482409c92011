Imports GaldeLio.MyriadDatabaseCore6

Namespace MyriadPlayoutCore6.MediaImportWizard

    Public Enum MediaIdAllocationEnum
        NextFreeMediaId = 0
        UseListOfMediaIds = 1
    End Enum

    Public Enum ConvertAudioTypeEnum
        DoNotConvert = 0
        ConvertToPrimaryFormat = 1
    End Enum

    Public Enum NormalisationModeEnum
        NoSetting = 0
    End Enum

    Public Enum OverwriteModeEnum
        NoOverwrite = 0
        AlwaysOverwrite = 1
        OverwriteIfDateNewer = 2
    End Enum

    ''' <summary>
    ''' One file to import and where it goes.
    ''' </summary>
    Public Class MediaImportItem

        Public Enum StatusEnum
            Pending = 0
            Imported = 1
            Skipped = 2
            Failed = 3
        End Enum

        Public Class SourceSettingsClass
            Public Property SourceFile As String
            Public Property ForceImage As String
        End Class

        Public Class DestSettingsClass
            Public Property MediaId As Integer
        End Class

        Public Property Status As StatusEnum
        Public Property SourceSettings As New SourceSettingsClass
        Public Property DestSettings As New DestSettingsClass
        Public Property ResolvedMediaFile As String

        Public Sub ResolveMediaFile()
            Throw New NotImplementedException()
        End Sub

    End Class

    ''' <summary>
    ''' Imports a set of media files into a playout database.
    ''' </summary>
    Public Class MediaImporter

        Public Property ReadSourceFilesProgress As ProgressClass
        Public Property CreateSummaryProgress As ProgressClass
        Public Property ItemProgress As ProgressClass
        Public Property UseExistingItemProgress As Boolean
        Public Property TotalImportProgress As ProgressClass
        Public Property MediaAllocationType As MediaIdAllocationEnum
        Public Property ConvertAudioType As ConvertAudioTypeEnum
        Public Property SanitiseTitleArtistChevrons As Boolean
        Public Property NormalisationMode As NormalisationModeEnum
        Public Property OverwriteMode As OverwriteModeEnum
        Public Property SetItemType As Boolean
        Public Property ItemType As MediaItemTypes
        Public ReadOnly Property ImportItems As New List(Of MediaImportItem)

        Public Sub New(database As MyriadDatabase, profileName As String, station As StationInfo, owner As Object, updateExistingItems As Boolean)
        End Sub

        Public Function InitialiseAsync() As Task
            Throw New NotImplementedException()
        End Function

        Public Function AddFilesAsync(fileNames As String(), silentMode As Boolean) As Task(Of IntegerResult)
            Throw New NotImplementedException()
        End Function

        Public Function CreateSummaryAsync(Progress As Boolean, AutoSelect As Boolean, CMDLineSilent As Boolean) As Task
            Throw New NotImplementedException()
        End Function

        Public Function RunImportAsync(items As List(Of MediaImportItem), silentMode As Boolean) As Task(Of IntegerResult)
            Throw New NotImplementedException()
        End Function

        Public Sub GenerateReport()
            Throw New NotImplementedException()
        End Sub

        Public Sub SaveReport(fileName As String, silentMode As Boolean)
            Throw New NotImplementedException()
        End Sub

    End Class

End Namespace
