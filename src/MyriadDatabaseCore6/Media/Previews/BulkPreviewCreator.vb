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

        Public Function CreatePreviewFilesAsync(database As MyriadDatabase, params As CreatePreviewFilesParams) As Task(Of ObjectResult(Of CreatePreviewFilesResult))
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
