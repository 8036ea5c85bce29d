Imports System.Net.Http.Formatting
Imports System.Web.Http
Imports System.Net.Http

Public Class RawBodyHandler
    Inherits DelegatingHandler
    ''' <summary>
    ''' Passes the request on to the next handler in the pipeline.
    ''' </summary>
    Private Function SendToInnerHandlerAsync(ByVal request As System.Net.Http.HttpRequestMessage, ByVal cancellationToken As System.Threading.CancellationToken) As Task(Of System.Net.Http.HttpResponseMessage)
        Return MyBase.SendAsync(request, cancellationToken)
    End Function

    ''' <summary>
    ''' Only the two matched paths have their whole body buffered in memory; every other request
    ''' goes through unchanged.
    ''' </summary>
    Protected Overrides Async Function SendAsync(ByVal request As System.Net.Http.HttpRequestMessage, ByVal cancellationToken As System.Threading.CancellationToken) As Task(Of System.Net.Http.HttpResponseMessage)
        ' Make sure this url is for actions that need the raw body
        If request.RequestUri.AbsolutePath.IndexOf("/api/Media/UpdateMediaItem", StringComparison.InvariantCultureIgnoreCase) >= 0 Then

            ' Read the request
            Dim rawBody As String = Await request.Content.ReadAsStringAsync()
            ' Now you can store the raw body in Request.Properties for later usage with setting a custom property called "RawBody"
            request.Properties("RawBody") = rawBody

            ' Any code which runs after this point will be able to read rawBody

            ' ** IMPORTANT ** we need to set the content for the request becauce ReadAsStringAsync() reads a stream
            ' without resetting it.  If we don't set the contents, the body of our request will be consumed and no
            ' further actions will be able to model bind.
            Dim contenttype As String = If(Not request.Content.Headers.ContentType Is Nothing, request.Content.Headers.ContentType.MediaType, "application/json")
            ' The new body is always UTF-8 and keeps only the media type, so any charset or other
            ' content headers the client sent are dropped. A body without a Content-Type is
            ' labelled application/json.
            request.Content = New StringContent(rawBody, System.Text.Encoding.UTF8, contenttype)
        End If
        ' This is a separate If, not ElseIf. A path holding both fragments is read twice, which
        ' works because the content was already replaced. Matching is a case-insensitive substring
        ' test anywhere in the path.
        If request.RequestUri.AbsolutePath.IndexOf("/api/Log/AddHour", StringComparison.InvariantCultureIgnoreCase) >= 0 Then

            ' Read the request
            Dim rawBody As String = Await request.Content.ReadAsStringAsync()
            ' Now you can store the raw body in Request.Properties for later usage with setting a custom property called "RawBody"
            request.Properties("RawBody") = rawBody

            ' Any code which runs after this point will be able to read rawBody

            ' ** IMPORTANT ** we need to set the content for the request becauce ReadAsStringAsync() reads a stream
            ' without resetting it.  If we don't set the contents, the body of our request will be consumed and no
            ' further actions will be able to model bind.
            Dim contenttype As String = If(Not request.Content.Headers.ContentType Is Nothing, request.Content.Headers.ContentType.MediaType, "application/json")
            request.Content = New StringContent(rawBody, System.Text.Encoding.UTF8, contenttype)
        End If
        Dim response As HttpResponseMessage = Await SendToInnerHandlerAsync(request, cancellationToken)

        Return response

    End Function
End Class
