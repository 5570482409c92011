Imports System.Data.SqlClient
Imports System.IO
Imports GaldeLio.Multimedia6

Namespace MyriadDatabaseCore6.Media.Previews

    ''' <summary>
    ''' Makes the low-resolution preview files of a range of media items.
    ''' </summary>
    Public Class BulkPreviewCreator

        Public Class CreatePreviewFilesParams
            Public Property StartId As Integer
            Public Property EndId As Integer
        End Class

        Public Class CreatePreviewFilesResult
            Public Property FilesCreated As Integer
            Public Property FilesUpToDate As Integer
        End Class

        Public Property CurrentProgress As ProgressItem
        Public Property OverallProgress As ProgressItem

        ''' <summary>
        ''' Makes a preview (the Media settings' PreviewAudioFormat, in the previews folder, named
        ''' from the media id) of each item in the range whose audio file exists, unless its preview
        ''' is already newer than its audio. An item whose preview can't be made is reported and
        ''' left out of both counts.
        ''' </summary>
        Public Async Function CreatePreviewFilesAsync(database As MyriadDatabase, params As CreatePreviewFilesParams) As Task(Of ObjectResult(Of CreatePreviewFilesResult))
            Dim result As New CreatePreviewFilesResult
            Dim items As List(Of MediaItem)
            Try
                Using connection As SqlConnection = database.OpenConnection()
                    items = Await ReadAsync(connection, "SELECT * FROM Media WHERE MediaId BETWEEN @start AND @end ORDER BY MediaId", AddressOf MyriadMedia.ReadItemRow, "@start", params.StartId, "@end", params.EndId)
                End Using
            Catch ex As Exception
                Return New ObjectResult(Of CreatePreviewFilesResult) With {.Result = result, .FailMessage = ReportError("reading the media items to preview", ex), .Exception = ex}
            End Try
            Dim format As AudioFormat = database.DatabaseSettings.Media.PreviewAudioFormat
            Dim folder As String = database.Media.PreviewsFolder
            Directory.CreateDirectory(folder)
            For i As Integer = 0 To items.Count - 1
                Dim item As MediaItem = items(i)
                If CurrentProgress IsNot Nothing Then CurrentProgress.Caption = item.ToString
                Dim preview As String = Path.Combine(folder, MyriadMedia.GetMediaItemFileTitle(item.MediaId) & GetFileExtension(format.FormatType))
                If File.Exists(item.MediaLocation) Then
                    If File.Exists(preview) AndAlso File.GetLastWriteTimeUtc(preview) > File.GetLastWriteTimeUtc(item.MediaLocation) Then
                        result.FilesUpToDate += 1
                    Else
                        Try
                            ConvertAudioFile(item.MediaLocation, preview, format)
                            result.FilesCreated += 1
                        Catch ex As Exception
                            ReportError($"creating the preview of media item {item.MediaId}", ex)
                            ' A partly written preview would look up to date on the next run.
                            If File.Exists(preview) Then File.Delete(preview)
                        End Try
                    End If
                End If
                CurrentProgress?.SetProgress(1, 1)
                OverallProgress?.SetProgress(i + 1, items.Count)
            Next
            Return New ObjectResult(Of CreatePreviewFilesResult) With {.Result = result}
        End Function

    End Class

End Namespace
