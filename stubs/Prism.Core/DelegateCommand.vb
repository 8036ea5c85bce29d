' Stand-in for Prism (Prism.Core), which no registry serves here (see README): the command class
' that part 009's NewsSource binds its "check now" button to. It runs the action it was given.
Imports System.Windows.Input

Namespace Prism.Commands

    Public Class DelegateCommand
        Implements ICommand

        Private ReadOnly _execute As Action
        Private ReadOnly _canExecute As Func(Of Boolean)

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub New(executeMethod As Action)
            Me.New(executeMethod, Function() True)
        End Sub

        Public Sub New(executeMethod As Action, canExecuteMethod As Func(Of Boolean))
            _execute = executeMethod
            _canExecute = canExecuteMethod
        End Sub

        Public Function CanExecute() As Boolean
            Return _canExecute Is Nothing OrElse _canExecute()
        End Function

        Public Sub Execute()
            _execute?.Invoke()
        End Sub

        Public Sub RaiseCanExecuteChanged()
            RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
        End Sub

        Private Function ICommand_CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return CanExecute()
        End Function

        Private Sub ICommand_Execute(parameter As Object) Implements ICommand.Execute
            Execute()
        End Sub

    End Class

End Namespace
