' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the metrics
' members that part 004 (the auto-importer) calls. Its hosts (Application Insights, Raygun) cannot
' be reached here, so it sends nothing.
Namespace GaldeLio.Common6

    Partial Public Class Metrics

        Public ReadOnly Property Owner As Object
        Public Shared Property RaygunUserId As String = ""

        Public Sub New()
        End Sub

        Public Sub New(owner As Object, isEnabled As Boolean)
            _Owner = owner
        End Sub

        Public Shared Sub SetRaygunUserId(userId As String)
            RaygunUserId = If(userId, "")
        End Sub

        ''' <summary>The start parameters, as Metrics.InitMetricsParams.</summary>
        Public Class InitMetricsParams

            Public Property ConnectionString As String
            Public Property RaygunApiKey As String
            Public Property IsEnabled As Boolean

            Public Sub New(connectionString As String, raygunApiKey As String, isEnabled As Boolean)
                Me.ConnectionString = connectionString
                Me.RaygunApiKey = raygunApiKey
                Me.IsEnabled = isEnabled
            End Sub

        End Class

    End Class

End Namespace
