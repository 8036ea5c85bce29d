' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): runs work on the
' WPF application's UI thread. It needs WPF, so it lives in this WPF stub beside Common6.
Imports System.Windows

Namespace GaldeLio.Common6

    Partial Public Class DispatchService

        ''' <summary>Runs the action on the application's dispatcher thread, or at once when there is no application or this is that thread.</summary>
        Public Shared Sub Invoke(action As Action)
            Dim dispatcher = Application.Current?.Dispatcher
            If dispatcher Is Nothing OrElse dispatcher.CheckAccess() Then
                action()
            Else
                RunOnLoopAsync(dispatcher, action).GetAwaiter().GetResult()
            End If
        End Sub

    End Class

End Namespace
