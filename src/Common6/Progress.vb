Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace Common6

    ''' <summary>
    ''' One step of an operation's progress: a caption and a percentage (0 to 100). ReferenceID and
    ''' SequenceIndex are free for the display to use (the console keeps the cursor row/column there).
    ''' </summary>
    Public Class ProgressItem : Implements INotifyPropertyChanged
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private _Caption As String = ""
        Private _Progress As Double

        Public Property ReferenceID As Integer
        Public Property SequenceIndex As Integer

        Public Sub New(Optional caption As String = "")
            _Caption = caption
        End Sub

        Public Property Caption As String
            Get
                Return _Caption
            End Get
            Set(value As String)
                If value = _Caption Then Exit Property
                _Caption = value
                OnPropertyChanged()
            End Set
        End Property

        Public Property Progress As Double
            Get
                Return _Progress
            End Get
            Set(value As Double)
                If value = _Progress Then Exit Property
                _Progress = value
                OnPropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' Sets Progress to the share of done in total (nothing when total is 0).
        ''' </summary>
        Public Sub SetProgress(done As Integer, total As Integer)
            If total > 0 Then Progress = 100.0 * done / total
        End Sub

        Protected Sub OnPropertyChanged(<CallerMemberName> Optional name As String = "")
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        End Sub
    End Class

    ''' <summary>
    ''' The progress of an operation as a list of actions. Whoever displays it handles the events;
    ''' the operation only adds actions and sets their Progress and Caption.
    ''' </summary>
    Public Class ProgressClass : Implements INotifyPropertyChanged

        Public Class ProgressChangedEventArgs : Inherits EventArgs
            Public Property NewValue As Double
        End Class

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Public Event ActionAdded(sender As ProgressClass, action As ProgressItem)
        Public Event ProgressActionItemPropertyChanged(sender As Object, action As ProgressItem, e As PropertyChangedEventArgs)
        Public Event CurrentActionCaptionChangedEvent(sender As ProgressClass, e As String)
        Public Event CurrentProgressChangedEvent(sender As ProgressClass, e As ProgressChangedEventArgs)

        Public ReadOnly Property Actions As New ObservableCollection(Of ProgressItem)
        Public Property MultiLine As Boolean

        Public ReadOnly Property CurrentAction As ProgressItem
            Get
                Return Actions.LastOrDefault
            End Get
        End Property

        Public Function AddAction(caption As String) As ProgressItem
            Return AddAction(New ProgressItem(caption))
        End Function

        Public Function AddAction(action As ProgressItem) As ProgressItem
            Actions.Add(action)
            AddHandler action.PropertyChanged, AddressOf Action_PropertyChanged
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Actions)))
            RaiseEvent ActionAdded(Me, action)
            Return action
        End Function

        Private Sub Action_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            Dim action As ProgressItem = CType(sender, ProgressItem)
            RaiseEvent ProgressActionItemPropertyChanged(Me, action, e)
            If action IsNot CurrentAction Then Exit Sub
            Select Case e.PropertyName
                Case NameOf(ProgressItem.Caption)
                    RaiseEvent CurrentActionCaptionChangedEvent(Me, action.Caption)
                Case NameOf(ProgressItem.Progress)
                    RaiseEvent CurrentProgressChangedEvent(Me, New ProgressChangedEventArgs With {.NewValue = action.Progress})
            End Select
        End Sub
    End Class

    ''' <summary>
    ''' A ProgressClass that starts with one action captioned with its title (unless told not to).
    ''' </summary>
    Public Class ProgressClassTracker : Inherits ProgressClass
        Public Sub New(Optional title As String = "", Optional addTitleAction As Boolean = True)
            If addTitleAction AndAlso title > "" Then AddAction(title)
        End Sub
    End Class

End Namespace
