Namespace MyriadDatabaseCore6.Media

    Public Interface IMedia
        Class SearchMediaResults
            Public Property Items As New List(Of MediaItem)
        End Class
    End Interface

End Namespace

Namespace MyriadDatabaseCore6

    Public Class SearchMediaParams
        Public Enum DateSearchTypeEnum
            None = 0
            Range = 1
        End Enum

        Public Property AdvancedMode As Boolean
        Public Property BypassDateHourRestrictions As Boolean
        Public Property OverrideFirstMediaId As Integer
        Public Property OverrideLastMediaId As Integer
        Public Property UseEditedDate As Boolean
        Public Property EditedDateType As DateSearchTypeEnum
        Public Property EditedDateStart As Date
        Public Property EditedDateEnd As Date
        Public Property UseAddedDate As Boolean
        Public Property AddedDateType As DateSearchTypeEnum
        Public Property AddedDateStart As Date
        Public Property AddedDateEnd As Date
        Public Property UseItemType As Boolean
        Public Property ItemType As MediaItemTypes
        Public Property AttributesStationId As Integer
        Public Property AdditionalInfo As MediaItemAdditionalInfoEnum
        Public Property RequiredAttributes As New List(Of ItemAttribute)
    End Class

    Public Class DeleteExpiredMediaResult
        Public Property ItemsDeleted As Integer
        Public Property FailedCount As Integer
    End Class

    Partial Public Class MyriadMedia

        Public Function SearchMediaAsync(params As SearchMediaParams) As Task(Of Media.IMedia.SearchMediaResults)
            Throw New NotImplementedException()
        End Function

        Public Function DeleteExpiredMediaAsync(startMediaId As Integer, endMediaId As Integer, progress As ProgressClass, Optional deleteFiles As Boolean = True, Optional silentMode As Boolean = False) As Task(Of DeleteExpiredMediaResult)
            Throw New NotImplementedException()
        End Function

        Public Function ReadIdsInUse(startMediaId As Integer, endMediaId As Integer, includeDeleted As Boolean, itemType As MediaItemTypes?, stationId As Integer?, silentMode As Boolean) As List(Of Integer)
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
