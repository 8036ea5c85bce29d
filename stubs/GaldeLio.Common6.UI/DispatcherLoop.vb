' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): how its
' DispatchService hands work to the application's dispatcher loop. Under Mono the loop is
' WindowsBase's Dispatcher, which runs what BeginInvoke queues but has no working Invoke or
' DispatcherOperation.Task, so the work is queued with BeginInvoke and its end is a task of its own.
Imports System.Windows.Threading

Namespace GaldeLio.Common6

    Friend Module DispatcherLoop

        ''' <summary>Queues the action on the dispatcher's loop; the task ends when it has run (with its exception, if it threw). Once the loop has shut down, nothing runs and the task is complete.</summary>
        Friend Function RunOnLoopAsync(dispatcher As Dispatcher, action As Action) As Task
            If dispatcher.HasShutdownStarted Then Return Task.CompletedTask
            Dim done As New TaskCompletionSource(Of Boolean)
            dispatcher.BeginInvoke(DispatcherPriority.Normal, New Action(
                Sub()
                    Try
                        action()
                        done.SetResult(True)
                    Catch ex As Exception
                        done.SetException(ex)
                    End Try
                End Sub))
            Return done.Task
        End Function

    End Module

End Namespace
