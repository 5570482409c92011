' Stand-in for the Prism library's DelegateCommand(Of T), which no package registry here serves:
' only what Helpers.vb uses, a command that runs the delegate it was made with.
Imports System.Windows.Input

Namespace Commands

    Public Class DelegateCommand(Of T) : Implements ICommand

        Private ReadOnly _Execute As Action(Of T)

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub New(executeMethod As Action(Of T))
            _Execute = executeMethod
        End Sub

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return True
        End Function

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            _Execute(CType(parameter, T))
        End Sub

    End Class

End Namespace
