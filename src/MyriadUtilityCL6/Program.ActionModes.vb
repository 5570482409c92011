' Declares the command-line action modes and the console helpers shared by the utility's module,
' and adapts the playout library's application-callback interface for a host with no user
' interface. Failure messages are printed in red and, when the Directory database is set up and
' both log codes are given, are also queued as system events. Ctrl+C does not end the process: the
' handler marshals onto the dispatcher and cancels MainCTS, so running work can stop through its
' token. The callback handler does nothing for UI requests and hands out only a progress object
' assigned from outside.
Option Explicit On
Option Infer Off
Option Strict On
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime
Imports System.Threading
Imports System.Windows.Threading

Imports GaldeLio.Common6
Imports GaldeLio.Common6.Forms
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.MediaLibrary
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Forms.PlayoutForm
Imports Newtonsoft.Json
Imports GaldeLio.Directory6

Namespace MyriadUtilityCL6
Partial Module Program

#Region " Shared Member Data "

    ''' <summary>
    ''' Members after Unknown take their numbers from declaration order, so inserting one in the
    ''' middle renumbers every later member. Unknown is 0, which is also the value of an unassigned
    ''' variable of this type.
    ''' </summary>
    Friend Enum ActionModeEnum
        Unknown = 0
        <Description("Schedule hours into the Log")> ScheduleLog
        <Description("Import hours into the Log")> ImportLog
        <Description("Export hours from the Log")> ExportLog
        <Description("Remove hours from the Log")> RemoveLog
        <Description("Schedule/Import+Merge adverts into the Log")> ScheduleAdverts
        <Description("Export Advert Rec files as XML")> ExportAdvertRecAsXml
        <Description("Remove adverts from Advert breaks in the Log")> RemoveAdvertsFromLog
        <Description("Delete Media item")> DeleteMedia
        <Description("Delete Expired items")> DeleteExpiredMedia
        <Description("Run Housekeeping")> RunHousekeeping
        <Description("Perform Database Maintenance")> DatabaseMaintenance
        <Description("Import a Media file")> ImportMediaFile
        <Description("Import Media files from a list file")> ImportMediaFiles
        <Description("Import Orphaned Media files")> ImportOrphanedMediaFiles
        <Description("Import Song/Link info from AutoTrack")> ImportMediaInfoFromAutoTrack
        <Description("Create remote preview files for media items")> CreateMediaItemPreviewFiles
        <Description("Import a Transport file")> ImportTransportFile
        <Description("Export a Media file")> ExportMediaFile
        <Description("Export multiple Media files")> ExportMediaFiles
        <Description("Export a Transport file")> ExportTransportFile
        <Description("Export multiple Transport files")> ExportTransportFiles
        <Description("Replicate with a Remote Myriad system")> ReplicateWithRemote
        GenerateAiVoiceLink
        ''' <summary>
        ''' This attribute sits on its own line but applies to GenerateAiVoiceLinks below, through
        ''' implicit line continuation.
        ''' </summary>
        <Description("Generates all voice links for the specified date range")>
        GenerateAiVoiceLinks
    End Enum

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' The message always goes to the console. It is logged to the Directory only when the database
    ''' exists and both logAppArea and logEventId have values. If either is Nothing, nothing is
    ''' logged.
    ''' </summary>
    Friend Sub WriteFailedMessageToConsole(message As String,
                                           logAppArea As Integer?,
                                           logEventId As Integer?)
        '' Write the message to the console
        Console.ForegroundColor = ConsoleColor.Red
        Console.WriteLine()
        Console.WriteLine(message)
        Console.WriteLine()
        ' Restores the default colours so later output is not printed in red.
        Console.ResetColor()

        If _DirectoryDatabase IsNot Nothing AndAlso
        logAppArea.HasValue AndAlso
        logEventId.HasValue Then

            ' The returned task is not awaited, so this method returns before the event is stored
            ' and never sees a failure from it. The event is flagged as a system event with status
            ' Unknown.
            _DirectoryDatabase?.AddEventAsync(New EventItem(logAppArea.Value,
                                                           logEventId.Value,
                                                           message,
                                                           DirectoryEventStatusEnum.Unknown) With {.IsSystemEvent = True})
        End If
    End Sub

    ''' <summary>
    ''' Setting e.Cancel keeps the process alive after Ctrl+C, so cancellation happens cooperatively
    ''' through MainCTS instead of terminating mid-operation.
    ''' </summary>
    Private Sub CancelKeyPressHandler(sender As Object,
                                      e As ConsoleCancelEventArgs)
        '' Allow the user to cancel the operation....
        e.Cancel = True

        Try
            ' Invoke runs the lambda on the dispatcher thread and waits for it. Cancel(False) runs
            ' every registered token callback before any of their exceptions are raised together.
            ' The empty Catch discards any such exception, so the handler never throws back into
            ' the console's event.
            DispatchService.Invoke(Sub()
                                       Console.WriteLine(Localisation.My.Resources.GeneralResources.CancelRequestedEllipsisWaitingText)
                                       MainCTS.Cancel(False)
                                   End Sub)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Skipped in silent mode, so unattended runs finish without blocking on input.
    ''' </summary>
    Friend Sub WaitForAnyKey()
        If Not _CMDLineSilent Then
            '' Wait for the user to press a key....
            Console.ResetColor()
            Console.WriteLine(Localisation.My.Resources.GeneralResources.PressAnyKeyToFinishText)
            Console.ReadKey()
        End If
    End Sub

    ''' <summary>
    ''' Adds an event to the Directory database asynchronously.
    ''' </summary>
    ''' <param name="eventItem">The event item to be added.</param>
    ''' <remarks>
    ''' This method requires the Directory database to be initialised.
    ''' If the Directory database is not initialised, the log event will not be added.
    ''' </remarks>
    Public Async Sub AddEventToDirectoryAsync(eventItem As EventItem)
        '' This requires the Directory database to be initalised,
        '' otherwise the log event will not be added....
        If _DirectoryDatabase Is Nothing Then Exit Sub

        ' As an Async Sub this cannot be awaited by callers. An exception from AddEventAsync is
        ' raised on the synchronization context rather than returned to the caller.
        Await _DirectoryDatabase.AddEventAsync(eventItem)
    End Sub

#End Region

End Module

''' <summary>
''' Lets playout-library code that needs an IAppCallback run in a console process. UI-related
''' members do nothing or return empty defaults.
''' </summary>
Friend Class AppCallbackHandler : Implements IAppCallback

#Region " Private Members "

    ''' <summary>
    ''' Holds whatever object is handed out by RequestDockedProgressBar. It is Nothing until the
    ''' Progress property is assigned.
    ''' </summary>
    Private _Progress As ProgressClass

#End Region

#Region " Public Properties "

    Public Property Progress As ProgressClass
        Get
            Return Me._Progress
        End Get
        Set(value As ProgressClass)
            Me._Progress = value
        End Set
    End Property

    Public Property OpenReportItemDelegate As IAppCallback.OpenReportItemMethod Implements IAppCallback.OpenReportItemDelegate

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Docked progress bars have no surface here, so displaying and releasing them are no-ops.
    ''' </summary>
    Public Sub DisplayDockedProgressBar(sender As Object, progress As ProgressClass) Implements IAppCallback.DisplayDockedProgressBar
    End Sub

    Public Sub ReleaseDockedProgressBar(sender As Object, progress As ProgressClass) Implements IAppCallback.ReleaseDockedProgressBar
    End Sub

    Public Sub SetupViewTile(newTile As IViewTile, databaseBase As MyriadDatabaseBase, stationId As Integer) Implements IAppCallback.SetupViewTile
    End Sub

    Public Sub TeardownViewTile(viewTile As IViewTile) Implements IAppCallback.TeardownViewTile
    End Sub

    ''' <summary>
    ''' Ignores both sender and style and returns the same shared Progress instance to every
    ''' requester.
    ''' </summary>
    Public Function RequestDockedProgressBar(sender As Object, style As IAppCallback.RequestProgressBarStyleEnum) As ProgressClass Implements IAppCallback.RequestDockedProgressBar
        Return Progress
    End Function

    ''' <summary>
    ''' Every station gets Nothing, so callers must cope with having no media engine.
    ''' </summary>
    Public Function GetMediaEngine(stationId As Integer) As MediaEngine Implements IAppCallback.GetMediaEngine
        Return Nothing
    End Function

    Public Sub EditItem(sender As Object, editArgs As IViewTileEditable.EditItemEventArgs) Implements IAppCallback.EditItem
    End Sub

    ''' <summary>
    ''' Awaiting the completed task only gives the Async method an await. It returns 0 at once
    ''' without playing anything, and QuickCue below does the same.
    ''' </summary>
    Public Async Function QuickPlayMediaItemAsync(sender As Object, params As QuickPlayParams, silentMode As Boolean) As Task(Of Integer) Implements IAppCallback.QuickPlayMediaItemAsync
        Await Task.CompletedTask
        Return 0
    End Function

    Public Async Function QuickCueMediaItemAsync(sender As Object, params As QuickPlayParams, silentMode As Boolean) As Task(Of Integer) Implements IAppCallback.QuickCueMediaItemAsync
        Await Task.CompletedTask
        Return 0
    End Function

    ''' <summary>
    ''' Returns Nothing, as if no library item had been chosen.
    ''' </summary>
    Public Async Function BrowseForLibraryItemAsync(parentElement As System.Windows.FrameworkElement,
                                                    databaseBasic As MyriadDatabaseBase,
                                                    currentUser As MyriadUser,
                                                    mediaEngine As MediaEngine,
                                                    params As BrowseForLibraryItemParams) As Task(Of MediaItem) Implements IAppCallback.BrowseForLibraryItemAsync
        Await Task.CompletedTask
        Return Nothing
    End Function

    ''' <summary>
    ''' Always returns False without importing any files.
    ''' </summary>
    Public Async Function ImportFilesAsync(e As IViewTileEditable.ImportFilesEventArgs, overwriteExisting As Boolean) As Task(Of Boolean) Implements IAppCallback.ImportFilesAsync
        Await Task.CompletedTask
        Return False
    End Function

#End Region

End Class

End Namespace
