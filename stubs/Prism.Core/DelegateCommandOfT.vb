' Stand-in for Prism (Prism.Core), which no registry serves here (see README): the command class
' with a parameter, which part 007 binds its "start task" buttons to. It runs the action it was
' given with the command parameter.
Imports System.Windows.Input

Namespace Prism.Commands

    Public Class DelegateCommand(Of T)
        Implements ICommand

        Private ReadOnly _execute As Action(Of T)
        Private ReadOnly _canExecute As Func(Of T, Boolean)

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub New(executeMethod As Action(Of T))
            Me.New(executeMethod, Function(p) True)
        End Sub

        Public Sub New(executeMethod As Action(Of T), canExecuteMethod As Func(Of T, Boolean))
            _execute = executeMethod
            _canExecute = canExecuteMethod
        End Sub

        Public Function CanExecute(parameter As T) As Boolean
            Return _canExecute Is Nothing OrElse _canExecute(parameter)
        End Function

        Public Sub Execute(parameter As T)
            _execute?.Invoke(parameter)
        End Sub

        Public Sub RaiseCanExecuteChanged()
            RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
        End Sub

        Private Function ICommand_CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return CanExecute(CType(parameter, T))
        End Function

        Private Sub ICommand_Execute(parameter As Object) Implements ICommand.Execute
            Execute(CType(parameter, T))
        End Sub

    End Class

End Namespace
