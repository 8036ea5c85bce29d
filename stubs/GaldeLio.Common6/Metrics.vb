' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): its usage
' metrics client, whose hosts (Application Insights, Raygun) cannot be reached here. It keeps the
' events it is given in memory and sends nothing.
Namespace GaldeLio.Common6

    Partial Public Class Metrics

        Public ReadOnly Property ApplicationName As String
        Public ReadOnly Property IsStartupFinished As Boolean

        ''' <summary>Events tracked so far: name, properties and metrics.</summary>
        Public ReadOnly Property TrackedEvents As New List(Of Tuple(Of String, Dictionary(Of String, String), Dictionary(Of String, Double)))

        Public Sub InitializeApplication(params As InitMetricsParams, applicationName As String)
            _ApplicationName = applicationName
        End Sub

        Public Sub ApplicationStartupFinished()
            _IsStartupFinished = True
        End Sub

        Public Sub TrackEvent(eventName As String, Optional properties As Dictionary(Of String, String) = Nothing, Optional metrics As Dictionary(Of String, Double) = Nothing)
            SyncLock TrackedEvents
                TrackedEvents.Add(Tuple.Create(eventName, properties, metrics))
            End SyncLock
        End Sub

    End Class

End Namespace
