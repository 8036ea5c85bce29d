' Stand-in for the maker's WPF helpers (GaldeLio.Common6.UI), which no registry serves: the message
' dialog and dispatcher call part 001's SYSTEM PopUpMessage/PopUpQuestion commands use. The daemon
' runs without a window and no one is at it: a message is written to the console, and a question
' is left unanswered (None).
Imports System.Windows

Namespace GaldeLio.Common6

    Partial Public Class DispatchService

        ''' <summary>Queues the action on the application's dispatcher without waiting, or runs it at once when there is no dispatcher loop.</summary>
        Public Shared Function InvokeAsync(action As Action) As System.Threading.Tasks.Task
            Dim dispatcher = Application.Current?.Dispatcher
            If dispatcher Is Nothing OrElse dispatcher.CheckAccess() Then
                action()
                Return System.Threading.Tasks.Task.CompletedTask
            End If
            Return RunOnLoopAsync(dispatcher, action)
        End Function

    End Class

    ''' <summary>The maker's message dialog.</summary>
    Public NotInheritable Class ModernDialog

        Public Shared Function ShowMessage(text As String, title As String, button As MessageBoxButton) As MessageBoxResult
            Console.WriteLine($"{title}: {text}")
            Return MessageBoxResult.None
        End Function

    End Class

End Namespace
