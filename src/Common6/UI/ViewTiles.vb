Namespace Common6.UI

    ''' <summary>
    ''' A view that the host can show.
    ''' </summary>
    Public Interface IViewTile
    End Interface

    ''' <summary>
    ''' A view whose items the host can edit and import files into.
    ''' </summary>
    Public Interface IViewTileEditable : Inherits IViewTile

        Class EditItemEventArgs : Inherits EventArgs
            Public Property Item As Object
        End Class

        Class ImportFilesEventArgs : Inherits EventArgs
            Public Property FileNames As New List(Of String)
        End Class

    End Interface

End Namespace
