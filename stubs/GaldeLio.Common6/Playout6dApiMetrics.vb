' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the metrics
' watcher as the playout engine's Web API controllers (part 001) make it and count their requests
' with it. No telemetry is sent from here; the counts are kept in memory.
Namespace GaldeLio.Common6

    Partial Public Class Metrics

        Partial Public Class ObjectWatcher

            Private ReadOnly _Counters As New System.Collections.Concurrent.ConcurrentDictionary(Of String, Long)

            Public Sub New(owner As Object, useTimer As Boolean, trackCounters As Boolean)
                Me.New(owner)
            End Sub

            ''' <summary>The counter name the Web API controllers count their requests under.</summary>
            Public ReadOnly Property RESTCount As String = NameOf(RESTCount)

            ''' <summary>Adds one to the counter for this name and key.</summary>
            Public Sub IncrementCounterValue(counterName As String, key As String)
                _Counters.AddOrUpdate($"{counterName}:{key}", 1, Function(k, v) v + 1)
            End Sub

        End Class

    End Class

End Namespace
