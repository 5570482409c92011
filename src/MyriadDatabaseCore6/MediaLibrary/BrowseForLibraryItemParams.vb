Namespace MyriadDatabaseCore6.MediaLibrary

    ''' <summary>
    ''' Holds only the media item type (ItemType) that a browse is given.
    ''' </summary>
    Public Class BrowseForLibraryItemParams
        Public Property ItemType As MediaItemTypes
    End Class

End Namespace
