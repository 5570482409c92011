Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Compression
Imports GaldeLio.Multimedia6
Imports Newtonsoft.Json

Namespace MyriadDatabaseCore6

    ''' <summary>
    ''' The media library of a playout database: items in the database, audio in the media folder.
    ''' </summary>
    Partial Public Class MyriadMedia

        Public Class ImportMediaFileParams
            Public Property Progress As ProgressClass
            Public Property InhibitWriteToMediaFile As Boolean
        End Class

        Public Class ImportTransportFileParams
            Public Property Progress As ProgressClass
        End Class

        Public Class ExportFileParams
            Public Property Progress As ProgressClass
            Public Property AudioFormat As Multimedia6.AudioFormat
        End Class

        Public Class ExportTransportFileParams
            Public Property Progress As ProgressClass
        End Class

        Public Class ImportMediaFileResult : Inherits BooleanResult
            Public Property MediaItem As MediaItem

            Public Overrides Function ToString() As String
                Return If(IsSuccess, $"{MyBase.ToString()}: {MediaItem}", MyBase.ToString())
            End Function
        End Class

        Public Class MediaItemStatus
            Public Property MediaId As Integer
            Public Property ItemTitle As String
        End Class

        ''' <summary>
        ''' The name of the item's data inside a transport file; its audio and image are stored
        ''' there as "audio" and "image" with their own extensions.
        ''' </summary>
        Private Const TransportItemEntry As String = "item.json"

        Private ReadOnly _Database As MyriadDatabase

        Public Sub New(database As MyriadDatabase)
            _Database = database
        End Sub

        ''' <summary>
        ''' The folder of the items' audio and image files: the Media settings' MediaFolder, or by
        ''' default one named after the database in the user's local application data.
        ''' </summary>
        Public ReadOnly Property MediaFolder As String
            Get
                Dim folder As String = _Database.DatabaseSettings.Media.MediaFolder
                If folder > "" Then Return folder
                Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "GaldeLio", "Media", _Database.DatabaseName)
            End Get
        End Property

        ''' <summary>
        ''' The folder of the items' preview files: the Media settings' PreviewsFolder, or by default
        ''' Previews in the media folder.
        ''' </summary>
        Public ReadOnly Property PreviewsFolder As String
            Get
                Dim folder As String = _Database.DatabaseSettings.Media.PreviewsFolder
                Return If(folder > "", folder, Path.Combine(MediaFolder, "Previews"))
            End Get
        End Property

        ''' <summary>
        ''' The file title (no folder, no extension) of a media id's files, e.g. 01000: the id
        ''' padded so that the folder lists in id order.
        ''' </summary>
        Public Shared Function GetMediaItemFileTitle(mediaId As Integer) As String
            Return mediaId.ToString("00000", Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Media ids run from 1 to the database's MaxMediaId.
        ''' </summary>
        Public Function IsMediaIdValid(mediaId As Double) As Boolean
            Return mediaId >= 1 AndAlso mediaId <= _Database.MaxMediaId
        End Function

        Public Function GetItemFilename(mediaId As Integer, formatType As AudioFormat.FormatTypeEnum) As String
            Return Path.Combine(MediaFolder, GetMediaItemFileTitle(mediaId) & GetFileExtension(formatType))
        End Function

        Public Function GetImageFilename(mediaId As Integer) As String
            Return Path.Combine(MediaFolder, GetMediaItemFileTitle(mediaId) & "." & _Database.DatabaseSettings.Media.DefaultImageFileExtension)
        End Function

        ''' <summary>
        ''' The Media table's columns as "@column", value pairs. With ReadItemRow this is the one
        ''' place of the row mapping: a later column is added to both.
        ''' </summary>
        Private Shared Function ItemColumns(item As MediaItem) As Object()
            Return {"@MediaId", item.MediaId, "@ItemType", CInt(item.ItemType), "@Title", item.Title, "@Artist", item.Artist,
                    "@ExternalReference", item.ExternalReference, "@MediaLocation", item.MediaLocation, "@LengthMs", CInt(item.Length.TotalMilliseconds),
                    "@AddedDateUtc", item.AddedDateUtc, "@EditedDateUtc", item.EditedDateUtc, "@ExpiryDateUtc", item.ExpiryDateUtc,
                    "@ContentExists", CInt(item.ContentExists), "@ImageFile", item.ImageFile,
                    "@Album", item.Album, "@Description", item.Description, "@DisplayAs", item.DisplayAs, "@Year", item.Year, "@IsSweeper", item.IsSweeper,
                    "@RunStartDateUtc", item.RunStartDateUtc, "@RunEndDateUtc", item.RunEndDateUtc, "@HourRestrictions", item.HourRestrictions, "@Copyright", JsonConvert.SerializeObject(item.Copyright)}
        End Function

        ''' <summary>
        ''' A media item from a row of "SELECT * FROM Media".
        ''' </summary>
        Friend Shared Function ReadItemRow(r As IDataRecord) As MediaItem
            Return New MediaItem With {.MediaId = CInt(r("MediaId")), .ItemType = CType(CInt(r("ItemType")), MediaItemTypes),
                .Title = SafeItem(r, "Title", ""), .Artist = SafeItem(r, "Artist", ""), .ExternalReference = SafeItem(r, "ExternalReference", ""),
                .MediaLocation = SafeItem(r, "MediaLocation", ""), .Length = TimeSpan.FromMilliseconds(CInt(r("LengthMs"))),
                .AddedDateUtc = CDate(r("AddedDateUtc")), .EditedDateUtc = CDate(r("EditedDateUtc")), .ExpiryDateUtc = SafeItem(Of Date?)(r, "ExpiryDateUtc", Nothing),
                .ContentExists = CType(CInt(r("ContentExists")), ContentExistsEnum), .ImageFile = SafeItem(r, "ImageFile", ""),
                .Album = SafeItem(r, "Album", ""), .Description = SafeItem(r, "Description", ""), .DisplayAs = SafeItem(r, "DisplayAs", ""), .Year = CInt(r("Year")), .IsSweeper = CBool(r("IsSweeper")),
                .RunStartDateUtc = SafeItem(Of Date?)(r, "RunStartDateUtc", Nothing), .RunEndDateUtc = SafeItem(Of Date?)(r, "RunEndDateUtc", Nothing), .HourRestrictions = SafeItem(r, "HourRestrictions", ""),
                .Copyright = If(JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(SafeItem(r, "Copyright", "")), New Dictionary(Of String, String))}
        End Function

        ''' <summary>
        ''' Writes the item's row, in place of any row its media id had.
        ''' </summary>
        Friend Async Function WriteItemAsync(item As MediaItem) As Task
            Dim values As Object() = ItemColumns(item)
            Dim names As New List(Of String)
            For i As Integer = 0 To values.Length - 1 Step 2
                names.Add(CStr(values(i)))
            Next
            Using connection As SqlConnection = _Database.OpenConnection()
                Await ExecuteAsync(connection, $"DELETE FROM Media WHERE MediaId = @MediaId; INSERT INTO Media ({String.Join(", ", names).Replace("@", "")}) VALUES ({String.Join(", ", names)})", values)
            End Using
        End Function

        ''' <summary>
        ''' The item in the media id, or Nothing when there is none or it can't be read.
        ''' </summary>
        Public Function ReadItem(mediaId As Integer, silentMode As Boolean) As MediaItem
            Try
                Using connection As SqlConnection = _Database.OpenConnection()
                    Return ReadAsync(connection, "SELECT * FROM Media WHERE MediaId = @id", AddressOf ReadItemRow, "@id", mediaId).GetAwaiter.GetResult().FirstOrDefault
                End Using
            Catch ex As SqlException
                ReportError($"reading media item {mediaId}", ex, silentMode)
                Return Nothing
            End Try
        End Function

        Public Async Function ReadItemStatusAsync(mediaId As Integer, silentMode As Boolean) As Task(Of MediaItemStatus)
            Using connection As SqlConnection = _Database.OpenConnection()
                Return (Await ReadAsync(connection, "SELECT MediaId, Title FROM Media WHERE MediaId = @id",
                                        Function(r) New MediaItemStatus With {.MediaId = r.GetInt32(0), .ItemTitle = SafeItem(r, "Title", "")}, "@id", mediaId)).FirstOrDefault
            End Using
        End Function

        ''' <summary>
        ''' Deletes the item's files (every file of its title in the media folder) and then its
        ''' row and attributes. False when the id holds no item, or a file can't be deleted: the
        ''' row then stays, so the item can still be found and deleted again.
        ''' </summary>
        Public Async Function DeleteItemAsync(mediaId As Integer, progress As ProgressClass, silentMode As Boolean) As Task(Of Boolean)
            Try
                If Await ReadItemStatusAsync(mediaId, silentMode) Is Nothing Then Return False
                If Directory.Exists(MediaFolder) Then
                    For Each file As String In Directory.GetFiles(MediaFolder, GetMediaItemFileTitle(mediaId) & ".*")
                        DFSDelete(file)
                    Next
                End If
                Using connection As SqlConnection = _Database.OpenConnection()
                    Await ExecuteAsync(connection, "DELETE FROM ItemAttributes WHERE MediaId = @id; DELETE FROM Media WHERE MediaId = @id", "@id", mediaId)
                End Using
                progress?.CurrentAction?.SetProgress(1, 1)
                Return True
            Catch ex As Exception
                ReportError($"deleting media item {mediaId}", ex, silentMode)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The lowest media id whose item has the external reference; 0 when none has.
        ''' </summary>
        Public Async Function FindMediaIdByExternalReferenceAsync(externalReference As String, silentMode As Boolean) As Task(Of Integer)
            Using connection As SqlConnection = _Database.OpenConnection()
                Return CInt(If(Await ScalarAsync(connection, "SELECT MIN(MediaId) FROM Media WHERE ExternalReference = @reference", "@reference", externalReference), 0))
            End Using
        End Function

        ''' <summary>
        ''' The import every media action shares: stores fileName as item.MediaId and writes the
        ''' item's row. The audio goes into the media folder in the primary audio format, copied
        ''' when the file already is in it and converted when not; with inhibitWriteToMediaFile the
        ''' file is left as it is, where it is (a file already in the media folder). The image, when
        ''' given, goes beside it. The length comes from the file, and so do a blank Title and
        ''' Artist (from its tags; the title from the file name when it has none).
        ''' </summary>
        Public Async Function StoreMediaFileAsync(item As MediaItem, fileName As String, imageFileName As String, inhibitWriteToMediaFile As Boolean, silentMode As Boolean) As Task(Of ImportMediaFileResult)
            Try
                If Not CheckFileExists(fileName) Then
                    Return New ImportMediaFileResult With {.FailMessage = String.Format(Localisation.My.Resources.GeneralResources.FileValueCouldNotBeFoundText, fileName)}
                End If
                Dim info As AudioFileInfo = ReadAudioFileInfo(fileName)
                item.MediaLocation = fileName
                If Not inhibitWriteToMediaFile Then
                    Dim primary As AudioFormat = _Database.DatabaseSettings.Media.PrimaryAudioFormat
                    item.MediaLocation = GetItemFilename(item.MediaId, primary.FormatType)
                    Directory.CreateDirectory(MediaFolder)
                    If GetAudioFormatTypeFromFileExtension(fileName) = primary.FormatType Then
                        File.Copy(fileName, item.MediaLocation, True)
                        ' A copy keeps its source's file time, but the stored file's should tell when it was
                        ' stored, so that previews older than it are made again.
                        File.SetLastWriteTimeUtc(item.MediaLocation, Date.UtcNow)
                    Else
                        ConvertAudioFile(fileName, item.MediaLocation, primary)
                        ' A compressed source's length is an estimate; the converted file's is exact.
                        info.Length = ReadAudioFileInfo(item.MediaLocation).Length
                    End If
                End If
                item.ImageFile = ""
                If CheckFileExists(imageFileName) Then
                    item.ImageFile = GetImageFilename(item.MediaId)
                    File.Copy(imageFileName, item.ImageFile, True)
                End If
                item.Length = info.Length
                If item.Title = "" Then item.Title = If(info.Title > "", info.Title, Path.GetFileNameWithoutExtension(fileName))
                If item.Artist = "" Then item.Artist = info.Artist
                item.ContentExists = ContentExistsEnum.Yes
                item.EditedDateUtc = Date.UtcNow
                If item.AddedDateUtc = Date.MinValue Then item.AddedDateUtc = item.EditedDateUtc
                Await WriteItemAsync(item)
                Return New ImportMediaFileResult With {.Result = True, .MediaItem = item}
            Catch ex As Exception
                Return New ImportMediaFileResult With {.FailMessage = ReportError($"importing {fileName} into media id {item.MediaId}", ex, silentMode), .Exception = ex}
            End Try
        End Function

        ''' <summary>
        ''' Imports an audio file as a new song in the media id.
        ''' </summary>
        Public Async Function ImportMediaFileAsync(mediaId As Integer, fileName As String, params As ImportMediaFileParams, silentMode As Boolean) As Task(Of ImportMediaFileResult)
            Dim result As ImportMediaFileResult = Await StoreMediaFileAsync(New MediaItem With {.MediaId = mediaId, .ItemType = MediaItemTypes.Song}, fileName, Nothing, params.InhibitWriteToMediaFile, silentMode)
            If result.Success Then params.Progress?.CurrentAction?.SetProgress(1, 1)
            Return result
        End Function

        ''' <summary>
        ''' Restores a transport file's item, audio and image into the media id.
        ''' </summary>
        Public Async Function ImportTransportFileAsync(mediaId As Integer, fileName As String, params As ImportTransportFileParams, silentMode As Boolean) As Task(Of ImportMediaFileResult)
            Dim folder As String = Path.Combine(Path.GetTempPath(), "GaldeLio-" & Guid.NewGuid.ToString("N"))
            Try
                ZipFile.ExtractToDirectory(fileName, folder)
                Dim item As MediaItem = JsonConvert.DeserializeObject(Of MediaItem)(File.ReadAllText(Path.Combine(folder, TransportItemEntry)))
                item.MediaId = mediaId
                Dim result As ImportMediaFileResult = Await StoreMediaFileAsync(item, Directory.GetFiles(folder, "audio.*").FirstOrDefault, Directory.GetFiles(folder, "image.*").FirstOrDefault, False, silentMode)
                If result.Success Then params.Progress?.CurrentAction?.SetProgress(1, 1)
                Return result
            Catch ex As Exception
                Return New ImportMediaFileResult With {.FailMessage = ReportError($"reading the transport file {fileName}", ex, silentMode), .Exception = ex}
            Finally
                If Directory.Exists(folder) Then Directory.Delete(folder, True)
            End Try
        End Function

        ''' <summary>
        ''' Writes the item's audio to fileName: a copy of the stored file, or converted to
        ''' params.AudioFormat (at its bit rate) when that is set.
        ''' </summary>
        Public Function ExportMediaFile(mediaId As Integer, fileName As String, params As ExportFileParams, silentMode As Boolean) As Boolean
            Dim item As MediaItem = ReadItem(mediaId, silentMode)
            If item Is Nothing OrElse Not CheckFileExists(item.MediaLocation) Then Return False
            Try
                If params.AudioFormat IsNot Nothing AndAlso params.AudioFormat.FormatType <> AudioFormat.FormatTypeEnum.Unknown Then
                    ConvertAudioFile(item.MediaLocation, fileName, params.AudioFormat)
                Else
                    File.Copy(item.MediaLocation, fileName, True)
                End If
                params.Progress?.CurrentAction?.SetProgress(1, 1)
                Return True
            Catch ex As Exception
                ReportError($"exporting media item {mediaId} to {fileName}", ex, silentMode)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Writes a transport file (a new zip at fileName) of the item: its audio, its data as JSON
        ''' and its image when it has one.
        ''' </summary>
        Public Async Function ExportTransportFileAsync(mediaId As Integer, fileName As String, params As ExportTransportFileParams, silentMode As Boolean) As Task(Of Boolean)
            Dim item As MediaItem = ReadItem(mediaId, silentMode)
            If item Is Nothing OrElse Not CheckFileExists(item.MediaLocation) Then Return False
            Try
                Using zip As ZipArchive = ZipFile.Open(fileName, ZipArchiveMode.Create)
                    zip.CreateEntryFromFile(item.MediaLocation, "audio" & Path.GetExtension(item.MediaLocation))
                    If CheckFileExists(item.ImageFile) Then zip.CreateEntryFromFile(item.ImageFile, "image" & Path.GetExtension(item.ImageFile))
                    Using writer As New StreamWriter(zip.CreateEntry(TransportItemEntry).Open())
                        Await writer.WriteAsync(JsonConvert.SerializeObject(item, Formatting.Indented))
                    End Using
                End Using
                params.Progress?.CurrentAction?.SetProgress(1, 1)
                Return True
            Catch ex As Exception
                ReportError($"exporting media item {mediaId} to {fileName}", ex, silentMode)
                Return False
            End Try
        End Function

    End Class

End Namespace
