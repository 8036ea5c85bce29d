' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the metrics
' watcher as the remote edit server (part 005) makes it, asking for its timer. No telemetry is sent
' from here, so the timer never runs.
Namespace GaldeLio.Common6

    Partial Public Class Metrics

        Partial Public Class ObjectWatcher

            Public Sub New(owner As Object, useTimer As Boolean)
                Me.New(owner)
            End Sub

        End Class

    End Class

End Namespace
