Imports GaldeLio.Common6.UI
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.MediaLibrary
Imports GaldeLio.MyriadMediaEngineCore6

Namespace MyriadPlayoutCore6

    ''' <summary>
    ''' What the application hosting the playout library does for it: views, progress bars,
    ''' media engines, editing and browsing. A host without a user interface answers plainly.
    ''' </summary>
    Public Interface IAppCallback

        ''' <summary>
        ''' RequestDockedProgressBar takes this style, and Normal is its only value.
        ''' </summary>
        Enum RequestProgressBarStyleEnum
            Normal = 0
        End Enum

        Delegate Sub OpenReportItemMethod(sender As Object, reportItem As Object)

        ''' <summary>
        ''' The property can be read and set, so whoever holds the callback can replace the method
        ''' of the OpenReportItemMethod type used to open a report item.
        ''' </summary>
        Property OpenReportItemDelegate As OpenReportItemMethod
        ''' <summary>
        ''' Display and Release take the same sender and ProgressClass, so a bar shown by one is
        ''' handed back by the other.
        ''' </summary>
        Sub DisplayDockedProgressBar(sender As Object, progress As ProgressClass)
        Sub ReleaseDockedProgressBar(sender As Object, progress As ProgressClass)
        ''' <summary>
        ''' Setup is given the database and station id a tile works with, while Teardown gets only
        ''' the tile.
        ''' </summary>
        Sub SetupViewTile(newTile As IViewTile, databaseBase As MyriadDatabaseBase, stationId As Integer)
        Sub TeardownViewTile(viewTile As IViewTile)
        Function RequestDockedProgressBar(sender As Object, style As RequestProgressBarStyleEnum) As ProgressClass
        ''' <summary>
        ''' The host is asked for a media engine per station id.
        ''' </summary>
        Function GetMediaEngine(stationId As Integer) As MediaEngine
        Sub EditItem(sender As Object, editArgs As IViewTileEditable.EditItemEventArgs)
        ''' <summary>
        ''' Quick play and quick cue take the same parameters and silent flag.
        ''' </summary>
        Function QuickPlayMediaItemAsync(sender As Object, params As QuickPlayParams, silentMode As Boolean) As Task(Of Integer)
        Function QuickCueMediaItemAsync(sender As Object, params As QuickPlayParams, silentMode As Boolean) As Task(Of Integer)
        Function BrowseForLibraryItemAsync(parentElement As System.Windows.FrameworkElement, databaseBasic As MyriadDatabaseBase, currentUser As MyriadUser, mediaEngine As MediaEngine, params As BrowseForLibraryItemParams) As Task(Of MediaItem)
        Function ImportFilesAsync(e As IViewTileEditable.ImportFilesEventArgs, overwriteExisting As Boolean) As Task(Of Boolean)

    End Interface

End Namespace
