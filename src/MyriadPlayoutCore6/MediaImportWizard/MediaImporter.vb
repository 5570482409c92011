Imports System.IO
Imports GaldeLio.Localisation.My.Resources
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.Multimedia6

Namespace MyriadPlayoutCore6.MediaImportWizard

    ''' <summary>
    ''' How the imported files get their media ids: the list file gives each one its own.
    ''' </summary>
    Public Enum MediaIdAllocationEnum
        UseListOfMediaIds = 1
    End Enum

    ''' <summary>
    ''' Each file is kept in its own format (in the media folder, named from its media id); the
    ''' program asks for no other.
    ''' </summary>
    Public Enum ConvertAudioTypeEnum
        DoNotConvert = 0
    End Enum

    ''' <summary>
    ''' Loudness normalisation; no mode but leaving the audio's level as it is exists.
    ''' </summary>
    Public Enum NormalisationModeEnum
        NoSetting = 0
    End Enum

    ''' <summary>
    ''' What happens to an item already in a listed media id (with updateExistingItems only;
    ''' without it such an item is always left alone).
    ''' </summary>
    Public Enum OverwriteModeEnum
        NoOverwrite = 0
        AlwaysOverwrite = 1
        ''' <summary>Replaced when the file was last written after the item was last edited.</summary>
        OverwriteIfDateNewer = 2
    End Enum

    ''' <summary>
    ''' One file to import and where it goes.
    ''' </summary>
    Public Class MediaImportItem

        Public Enum StatusEnum
            Pending = 0
            Imported = 1
            Replaced = 2
            Skipped = 3
            Failed = 4
        End Enum

        Public Class SourceSettingsClass
            Public Property SourceFile As String = ""
            Public Property ForceImage As String
        End Class

        Public Class DestSettingsClass
            Public Property MediaId As Integer
        End Class

        Public Property Status As StatusEnum
        ''' <summary>Why the item was skipped or failed, or what it replaced.</summary>
        Public Property Message As String = ""
        Public Property SourceSettings As New SourceSettingsClass
        Public Property DestSettings As New DestSettingsClass
        Public Property ResolvedMediaFile As String = ""
        ''' <summary>The item in the media id that the summary found and chose to replace.</summary>
        Friend Property ExistingItem As MediaItem

        ''' <summary>
        ''' The source file's full path (a list file's lines may name files relative to it).
        ''' </summary>
        Public Sub ResolveMediaFile()
            ResolvedMediaFile = Path.GetFullPath(SourceSettings.SourceFile)
        End Sub

    End Class

    ''' <summary>
    ''' Imports a set of media files into a playout database, each through the library's own import
    ''' (MyriadMedia.StoreMediaFileAsync). Its stages: AddFilesAsync reads the list, the caller may
    ''' give items their images, CreateSummaryAsync decides what happens to items already in the
    ''' ids, RunImportAsync imports, GenerateReport/SaveReport tell the outcome.
    ''' </summary>
    Public Class MediaImporter

        Public Property ReadSourceFilesProgress As ProgressClass
        Public Property CreateSummaryProgress As ProgressClass
        Public Property ItemProgress As ProgressClass
        ''' <summary>The program sets it: items add no progress actions of their own.</summary>
        Public Property UseExistingItemProgress As Boolean
        Public Property TotalImportProgress As ProgressClass
        ''' <summary>The list file gives each file its media id; there is no other way here.</summary>
        Public Property MediaAllocationType As MediaIdAllocationEnum = MediaIdAllocationEnum.UseListOfMediaIds
        Public Property ConvertAudioType As ConvertAudioTypeEnum
        ''' <summary>Chevrons (&lt; &gt;) in the items' titles and artists become round brackets (the program always asks).</summary>
        Public Property SanitiseTitleArtistChevrons As Boolean
        Public Property NormalisationMode As NormalisationModeEnum
        Public Property OverwriteMode As OverwriteModeEnum
        ''' <summary>Every imported item gets ItemType; without it a new item is a song and a replaced one keeps its type.</summary>
        Public Property SetItemType As Boolean
        Public Property ItemType As MediaItemTypes
        Public ReadOnly Property ImportItems As New List(Of MediaImportItem)

        Private ReadOnly _Database As MyriadDatabase
        Private ReadOnly _UpdateExistingItems As Boolean
        Private _Report As New List(Of String)

        ''' <param name="updateExistingItems">Whether items already in the listed ids may be replaced at all (see OverwriteMode).</param>
        Public Sub New(database As MyriadDatabase, profileName As String, station As StationInfo, owner As Object, updateExistingItems As Boolean)
            _Database = database
            _UpdateExistingItems = updateExistingItems
        End Sub

        ''' <summary>
        ''' Starts a new import: no items, no report.
        ''' </summary>
        Public Function InitialiseAsync() As Task
            ImportItems.Clear()
            _Report.Clear()
            Return Task.CompletedTask
        End Function

        ''' <summary>
        ''' Adds the files named in the list files. A line is a media file and its media id,
        ''' separated by the line's last comma, e.g. "Adverts/Car Sale.mp3, 1000"; a relative file is
        ''' found from the list file's folder, blank lines are passed over. A line that can't be
        ''' imported (no file or id, an id out of range or listed before, a missing file) is added
        ''' as Failed with its reason. The result is the number of items added as Pending.
        ''' </summary>
        Public Async Function AddFilesAsync(fileNames As String(), silentMode As Boolean) As Task(Of IntegerResult)
            Dim pending As Integer = 0
            For Each listFile As String In fileNames
                Try
                    Dim lines As String() = Await Task.Run(Function() File.ReadAllLines(listFile))
                    For i As Integer = 0 To lines.Length - 1
                        If lines(i).Trim > "" Then
                            Dim item As MediaImportItem = ReadListLine(lines(i), Path.GetDirectoryName(Path.GetFullPath(listFile)))
                            If item.Status = MediaImportItem.StatusEnum.Failed Then item.Message = $"line {i + 1}: {item.Message}"
                            If item.Status = MediaImportItem.StatusEnum.Pending Then pending += 1
                            ImportItems.Add(item)
                        End If
                    Next
                    ReadSourceFilesProgress?.AddAction(Path.GetFileName(listFile)).SetProgress(1, 1)
                Catch ex As Exception
                    Return New IntegerResult With {.FailMessage = ReportError($"reading the list file {listFile}", ex, silentMode), .Exception = ex}
                End Try
            Next
            Return New IntegerResult(pending)
        End Function

        Private Function ReadListLine(line As String, listFolder As String) As MediaImportItem
            Dim item As New MediaImportItem With {.Status = MediaImportItem.StatusEnum.Failed}
            Dim comma As Integer = line.LastIndexOf(","c)
            Dim mediaId As Integer
            item.SourceSettings.SourceFile = If(comma < 0, line, line.Substring(0, comma)).Trim.Trim(""""c)
            If item.SourceSettings.SourceFile = "" Then
                item.Message = "no media file"
                Return item
            End If
            item.SourceSettings.SourceFile = Path.Combine(listFolder, item.SourceSettings.SourceFile)
            item.ResolveMediaFile()
            If comma < 0 OrElse Not Integer.TryParse(line.Substring(comma + 1).Trim, mediaId) Then
                item.Message = "no media id"
            ElseIf Not _Database.Media.IsMediaIdValid(mediaId) Then
                item.Message = $"media id {mediaId} is not from 1 to {_Database.MaxMediaId}"
            ElseIf ImportItems.Any(Function(other) other.Status = MediaImportItem.StatusEnum.Pending AndAlso other.DestSettings.MediaId = mediaId) Then
                item.Message = $"media id {mediaId} is given to an earlier line"
            ElseIf Not CheckFileExists(item.ResolvedMediaFile) Then
                item.Message = String.Format(GeneralResources.FileValueCouldNotBeFoundText, item.ResolvedMediaFile)
            Else
                item.Status = MediaImportItem.StatusEnum.Pending
            End If
            ' A failed line keeps the id it names, so the results show it.
            item.DestSettings.MediaId = mediaId
            Return item
        End Function

        ''' <summary>
        ''' Decides each pending item whose media id already holds an item: it is replaced only with
        ''' updateExistingItems and an OverwriteMode that lets it be (by date: the file last written
        ''' after the item was last edited); otherwise it is Skipped and the item stays as it is.
        ''' The program always asks for the progress and has the items selected automatically.
        ''' </summary>
        Public Async Function CreateSummaryAsync(Progress As Boolean, AutoSelect As Boolean, CMDLineSilent As Boolean) As Task
            Dim items As List(Of MediaImportItem) = ImportItems.Where(Function(i) i.Status = MediaImportItem.StatusEnum.Pending).ToList
            Dim action As ProgressItem = CreateSummaryProgress?.AddAction("Checking the media ids")
            For n As Integer = 0 To items.Count - 1
                Dim item As MediaImportItem = items(n)
                Dim existing As MediaItem = Await Task.Run(Function() _Database.Media.ReadItem(item.DestSettings.MediaId, CMDLineSilent))
                If existing IsNot Nothing Then
                    If _UpdateExistingItems AndAlso (OverwriteMode = OverwriteModeEnum.AlwaysOverwrite OrElse
                        (OverwriteMode = OverwriteModeEnum.OverwriteIfDateNewer AndAlso File.GetLastWriteTimeUtc(item.ResolvedMediaFile) > existing.EditedDateUtc)) Then
                        item.ExistingItem = existing
                    Else
                        item.Status = MediaImportItem.StatusEnum.Skipped
                        item.Message = $"kept the existing item {existing}"
                    End If
                End If
                action?.SetProgress(n + 1, items.Count)
            Next
        End Function

        ''' <summary>
        ''' Imports the pending items, each as one item of the media library (an item chosen to be
        ''' replaced is deleted first, files and all, as ImportMediaFile does). A failed item is
        ''' marked Failed with its reason and the rest go on, so the result is never a failure: it
        ''' is the number imported or replaced.
        ''' </summary>
        Public Async Function RunImportAsync(items As List(Of MediaImportItem), silentMode As Boolean) As Task(Of IntegerResult)
            Dim pending As List(Of MediaImportItem) = items.Where(Function(i) i.Status = MediaImportItem.StatusEnum.Pending).ToList
            Dim total As ProgressItem = TotalImportProgress?.AddAction($"Importing {pending.Count} media files")
            Dim done As Integer = 0
            For Each item As MediaImportItem In pending
                Try
                    Await ImportItemAsync(item, silentMode)
                Catch ex As Exception
                    item.Status = MediaImportItem.StatusEnum.Failed
                    item.Message = ReportError($"importing {item.ResolvedMediaFile} into media id {item.DestSettings.MediaId}", ex, silentMode)
                End Try
                If item.Status <> MediaImportItem.StatusEnum.Failed Then done += 1
                total?.SetProgress(pending.IndexOf(item) + 1, pending.Count)
            Next
            Return New IntegerResult(done)
        End Function

        Private Async Function ImportItemAsync(item As MediaImportItem, silentMode As Boolean) As Task
            Dim media As MyriadMedia = _Database.Media
            Dim mediaId As Integer = item.DestSettings.MediaId
            If item.ExistingItem IsNot Nothing AndAlso Not Await media.DeleteItemAsync(mediaId, Nothing, silentMode) Then
                item.Status = MediaImportItem.StatusEnum.Failed
                item.Message = $"the existing item {item.ExistingItem} could not be deleted"
                Exit Function
            End If
            Dim newItem As New MediaItem With {.MediaId = mediaId,
                .ItemType = If(SetItemType, ItemType, If(item.ExistingItem?.ItemType, MediaItemTypes.Song))}

            ' DoNotConvert: the file goes into the media folder as it is, and the library's import
            ' takes it from there; a format the library doesn't know is converted after all.
            Dim fileName As String = item.ResolvedMediaFile
            Dim formatType As AudioFormat.FormatTypeEnum = GetAudioFormatTypeFromFileExtension(fileName)
            Dim keepFormat As Boolean = formatType <> AudioFormat.FormatTypeEnum.Unknown
            If keepFormat Then
                fileName = media.GetItemFilename(mediaId, formatType)
                Directory.CreateDirectory(media.MediaFolder)
                File.Copy(item.ResolvedMediaFile, fileName, True)
                ' The copy tells when it was stored, as the library's own store does, so that
                ' previews older than it are made again.
                File.SetLastWriteTimeUtc(fileName, Date.UtcNow)
            End If
            Dim result As MyriadMedia.ImportMediaFileResult = Await media.StoreMediaFileAsync(newItem, fileName, item.SourceSettings.ForceImage, keepFormat, silentMode)
            If Not result.Success Then
                If keepFormat Then File.Delete(fileName)
                item.Status = MediaImportItem.StatusEnum.Failed
                item.Message = result.FailOrExceptionMessage
                Exit Function
            End If
            ' The copy is named from the media id: an untagged file's title is its own name.
            If keepFormat AndAlso newItem.Title = Path.GetFileNameWithoutExtension(fileName) Then
                newItem.Title = Path.GetFileNameWithoutExtension(item.ResolvedMediaFile)
                Await media.WriteItemAsync(newItem)
            End If

            If (newItem.Title & newItem.Artist).IndexOfAny({"<"c, ">"c}) >= 0 Then
                newItem.Title = newItem.Title.Replace("<", "(").Replace(">", ")")
                newItem.Artist = newItem.Artist.Replace("<", "(").Replace(">", ")")
                Await media.WriteItemAsync(newItem)
            End If
            item.Status = If(item.ExistingItem Is Nothing, MediaImportItem.StatusEnum.Imported, MediaImportItem.StatusEnum.Replaced)
            item.Message = If(item.ExistingItem Is Nothing, newItem.ToString, $"{newItem}, replacing {item.ExistingItem}")
        End Function

        ''' <summary>
        ''' Makes the report: a line per item, its file, media id, outcome and the reason or item.
        ''' </summary>
        Public Sub GenerateReport()
            _Report = ImportItems.Select(Function(i) String.Format(GeneralResources.ImportValueIntoValueSummaryText, i.ResolvedMediaFile, i.DestSettings.MediaId, i.Status) &
                                             If(i.Message > "", $" ({i.Message})", "")).ToList
        End Sub

        ''' <summary>
        ''' Writes the report made by GenerateReport to fileName, in place of any file there.
        ''' </summary>
        Public Sub SaveReport(fileName As String, silentMode As Boolean)
            File.WriteAllLines(fileName, _Report)
            BRDebug.Append($"report saved to {fileName}")
        End Sub

    End Class

End Namespace
