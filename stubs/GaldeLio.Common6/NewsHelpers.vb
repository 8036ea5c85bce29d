' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the database,
' progress, log, HTML and HTTP helpers that part 009 (the news library) uses, doing their work
' for real where it is plain.
Namespace GaldeLio.Common6

    Partial Public Class DatabaseDescription
    End Class

    Partial Public Class ProgressClass
    End Class

    Partial Public Class AppLog
    End Class

    Partial Public Class HtmlHelper
    End Class

    ''' <summary>Told by an HTTP API client when a request fails.</summary>
    Public Interface IHttpApiCallback
        Sub OnApiRequestError(statusCode As Net.HttpStatusCode, content As String)
    End Interface

End Namespace

Namespace GaldeLio.Common6

    Partial Public Class Metrics

        ''' <summary>Keeps the object whose use is measured; telemetry is not sent from here.</summary>
        Partial Public Class ObjectWatcher

            Public Sub New(owner As Object)
                Me.Owner = owner
            End Sub

            Public ReadOnly Property Owner As Object

        End Class

    End Class

End Namespace
