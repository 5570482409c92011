Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.Directory6
Imports System.ComponentModel
Imports System.Reflection
Imports System.Threading

Namespace MyriadUtilityCL6
Partial Module Program
    'https://learn.microsoft.com/en-us/azure/azure-monitor/app/connection-strings
    Public Const MYRIADCOMMANDLINE6_APPINSIGHTS_CONNSTRING As String = "InstrumentationKey=YOUR_INSTRUMENTATION_KEY;IngestionEndpoint=https://northeurope-2.in.applicationinsights.azure.com/;LiveEndpoint=https://northeurope.livediagnostics.monitor.azure.com/;ApplicationId=YOUR_APPLICATION_ID"
    Public AppMetrics As New Metrics
    Friend _CMDLineSilent As Boolean
    Friend _SharedSettings As MyriadDatabaseCore6.SharedSettings
    Friend AzureMessagingProvider As AzureMethods.AzureMessagingProvider
    Private Const PROGRESS_CAPTION_COUNT As Integer = 50
    Private Const PROGRESS_CHAR_COUNT As Integer = 30

    'Equivalents of progressReporter and progressBar for when this is used on CL:
    Friend WithEvents _Progress As ProgressClassTracker
    Private _WrittenFirstProgressAction As Boolean
    Public Property Progress As ProgressClassTracker
        Get
            Return _Progress
        End Get
        Set(value As ProgressClassTracker)
            'Only update if changing Instance:
            If _Progress Is Nothing OrElse Not _Progress.Equals(value) Then
                'Update _Progress:
                _Progress = value

                'If we've just set a new value as the global _Progress, we now need to take the liberty of firing the set for the ActionAdded handler:
                If _Progress?.Actions IsNot Nothing AndAlso _Progress.Actions.Count > 0 Then _Progress_ActionAdded(_Progress, _Progress.Actions.FirstOrDefault)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Writes the new Action's title to the console - CurrentCursorPos is stored in the added action (ReferenceID) so that subsequent progress updates 
    ''' </summary>
    Private Sub _Progress_ActionAdded(sender As ProgressClass, action As ProgressItem) Handles _Progress.ActionAdded
        Dim strCaption As String = action.Caption

        'If Progress with a blank caption then skip:
        If Not String.IsNullOrWhiteSpace(strCaption) Then

            'If there have been a previous Progress item, then write a blank line first:
            If _WrittenFirstProgressAction Then
                Console.WriteLine()
            Else
                _WrittenFirstProgressAction = True
            End If

            'Prepare and add the caption:
            'NB We always need to pad the caption because if it is less than the max number of characters then it may have an old value left in it which we would not want to remain
            If strCaption.Length > PROGRESS_CAPTION_COUNT Then
                ' Captions are cut to exactly 50 characters. For example, 60 characters become the
                ' first 47 plus "...".
                strCaption = strCaption.Substring(0, PROGRESS_CAPTION_COUNT - 3) & "..."
            End If
            ' Padding with dots to the full width overwrites any longer caption previously drawn
            ' on this line.
            Console.Write(strCaption.PadRight(PROGRESS_CAPTION_COUNT, "."c))

            'Now store the current cursor position along with the action. These can then be used by the progress handler
            'NB ReferenceID holds the Console.CursorTop when the Caption is first printed;
            'NB SequenceIndex holds Console.CursorLeft when the Caption is first printed;
            action.ReferenceID = Console.CursorTop
            action.SequenceIndex = Console.CursorLeft
        End If
    End Sub

    Private Sub _Progress_ProgressActionItemPropertyChanged(sender As Object, action As ProgressItem, e As PropertyChangedEventArgs) Handles _Progress.ProgressActionItemPropertyChanged
        'Update progress:
        Select Case e.PropertyName
            Case NameOf(ProgressItem.Progress)
                Dim cursTabNow As Integer = Console.CursorTop

                'Set progress to the pertinent location:
                Dim coreLength As Short = CShort(PROGRESS_CHAR_COUNT * (ToRange(action.Progress, 0, 100) / 100))
                Dim progressChars As String = New String("x"c, coreLength)
                Dim progressPadding As String = ""
                If coreLength < PROGRESS_CHAR_COUNT Then
                    'Pad right with "-"
                    progressPadding = New String("-"c, PROGRESS_CHAR_COUNT - coreLength)
                End If

                ' If positioning fails, the exception is swallowed and the bar is still written
                ' wherever the cursor happens to be.
                Try
                    ' A row of 0 is treated as not recorded, so the bar goes on the current row.
                    ' That covers actions with a blank caption, which never get a ReferenceID.
                    If action.ReferenceID > 0 Then
                        ' Column 51 is the caption width (50) plus a one-column gap. If
                        ' PROGRESS_CAPTION_COUNT changes, this must change with it.
                        Console.SetCursorPosition(51, action.ReferenceID)
                    Else
                        Console.CursorLeft = 51
                    End If
                Catch argex As ArgumentOutOfRangeException

                Catch ex As Exception

                End Try

                'Try and update - uses the ActionClass' defined cursor position:
                Console.Write("[" & progressChars & progressPadding & "]")

                'Reset cursor position
                Try
                    ' Only the row is restored, so later output carries on from the line the
                    ' cursor was on before the redraw.
                    Console.CursorTop = cursTabNow
                Catch ex As Exception

                End Try
        End Select
    End Sub

    'Progress captions are sent through to here but do not have IDs and might not have spaces to move on
    Private Sub _Progress_CurrentActionCaptionChangedEvent(sender As ProgressClass, e As String) Handles _Progress.CurrentActionCaptionChangedEvent
        If Not String.IsNullOrWhiteSpace(e) Then
            Try
                Dim strCaption As String = e
                ' The caption overwrites the current line from column 0 instead of starting a new
                ' line.
                Console.CursorLeft = 0
                'Prepare and add the caption, padding if necessary:
                'NB We always need to pad the caption because if it is less than the max number of characters then it may have an old value left in it which we would not want to remain
                If strCaption.Length > PROGRESS_CAPTION_COUNT Then
                    strCaption = strCaption.Substring(0, PROGRESS_CAPTION_COUNT - 3) & "..."
                End If
                Console.Write(strCaption.PadRight(PROGRESS_CAPTION_COUNT, "."c))
            Catch ex1 As ArgumentOutOfRangeException
                'Console.CursorLeft = 50, or out of range of WindowWidth - Ignore - NOOP!
            Catch ex As Exception
                'Ignore this, might be as UI has just not caught up
            End Try
        End If
    End Sub

    Private Sub _Progress_CurrentProgressChangedEvent(sender As ProgressClass, e As ProgressClass.ProgressChangedEventArgs) Handles _Progress.CurrentProgressChangedEvent
        'Set progress to the pertinent location:
        Dim coreLength As Short = CShort(PROGRESS_CHAR_COUNT * (ToRange(e.NewValue, 0, 100) / 100))
        Dim progressChars As String = New String("x"c, coreLength)
        Dim progressPadding As String = ""
        If coreLength < PROGRESS_CHAR_COUNT Then
            'Pad right with "-"
            progressPadding = New String("-"c, PROGRESS_CHAR_COUNT - coreLength)
        End If
        Try
            ' No row is set here, so the bar is drawn on whatever row the cursor is on.
            Console.CursorLeft = 51

            Console.Write("[" & progressChars & progressPadding & "]")
        Catch argex As ArgumentOutOfRangeException
            'Console.CursorLeft = 50, or out of range of WindowWidth - Ignore - NOOP!
        Catch ex As Exception
            'Ignore this, might be as UI has just not caught up
        End Try
    End Sub
    Private Sub _Progress_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _Progress.PropertyChanged
        Select Case e.PropertyName
            Case NameOf(ProgressClass.Actions)

            Case Else

        End Select
    End Sub

    Private Const MYRIAD_DIRECTORY_APPNAME As String = "Myriad Command Line Utility v6"
    Private Const MYRIADPLAYOUT_PRODUCT_ID As Integer = 10105
    Friend _DirectoryDatabase As GaldeLio.Directory6.DirectoryDatabase

    'MyriadDatabase - this is defined JIT exclusively so that everything knows when and exactly how it is connected to the database:
    Friend WithEvents _MyriadDatabase As MyriadDatabase
    Private Sub _MyriadDatabase_LogActionEvent(sender As MyriadDatabase, eventItem As EventItem) Handles _MyriadDatabase.LogActionEvent
        ' Events that are Nothing are not forwarded to the directory.
        If eventItem IsNot Nothing Then
            AddEventToDirectoryAsync(eventItem)
        End If
    End Sub
    ''' <summary>
    ''' The mode stays Unknown until it is assigned.
    ''' </summary>
    Private _ActionMode As ActionModeEnum = ActionModeEnum.Unknown
    Friend Property ActionMode As ActionModeEnum
        Get
            Return _ActionMode
        End Get
        Set(value As ActionModeEnum)
            _ActionMode = value
        End Set
    End Property
    Private Const UTILITYCL_RAYGUN_APIKEY As String = "YOUR_RAYGUN_API_KEY"
    Friend MainCTS As New System.Threading.CancellationTokenSource()
End Module

End Namespace
