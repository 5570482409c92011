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

            Public ReadOnly Property Success As Boolean
                Get
                    Return IsSuccess
                End Get
            End Property
        End Class

        Public Class MediaItemStatus
            Public Property MediaId As Integer
            Public Property ItemTitle As String
        End Class

        Private ReadOnly _Database As MyriadDatabase

        Public Sub New(database As MyriadDatabase)
            _Database = database
        End Sub

        ''' <summary>
        ''' The file title (no folder, no extension) of a media id's files.
        ''' </summary>
        Public Shared Function GetMediaItemFileTitle(mediaId As Integer) As String
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' Media ids run from 1 to the database's MaxMediaId.
        ''' </summary>
        Public Function IsMediaIdValid(mediaId As Double) As Boolean
            Return mediaId >= 1 AndAlso mediaId <= _Database.MaxMediaId
        End Function

        Public Function GetItemFilename(mediaId As Integer, formatType As Multimedia6.AudioFormat.FormatTypeEnum) As String
            Throw New NotImplementedException()
        End Function

        Public Function ReadItem(mediaId As Integer, silentMode As Boolean) As MediaItem
            Throw New NotImplementedException()
        End Function

        Public Function ReadItemStatusAsync(mediaId As Integer, silentMode As Boolean) As Task(Of MediaItemStatus)
            Throw New NotImplementedException()
        End Function

        Public Function DeleteItemAsync(mediaId As Integer, progress As ProgressClass, silentMode As Boolean) As Task(Of Boolean)
            Throw New NotImplementedException()
        End Function

        Public Function FindMediaIdByExternalReferenceAsync(externalReference As String, silentMode As Boolean) As Task(Of Integer)
            Throw New NotImplementedException()
        End Function

        Public Function ImportMediaFileAsync(mediaId As Integer, fileName As String, params As ImportMediaFileParams, silentMode As Boolean) As Task(Of ImportMediaFileResult)
            Throw New NotImplementedException()
        End Function

        Public Function ImportTransportFileAsync(mediaId As Integer, fileName As String, params As ImportTransportFileParams, silentMode As Boolean) As Task(Of ImportMediaFileResult)
            Throw New NotImplementedException()
        End Function

        Public Function ExportMediaFile(mediaId As Integer, fileName As String, params As ExportFileParams, silentMode As Boolean) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function ExportTransportFileAsync(mediaId As Integer, fileName As String, params As ExportTransportFileParams, silentMode As Boolean) As Task(Of Boolean)
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
