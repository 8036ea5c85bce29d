' Stand-in for Microsoft.Owin's AppBuilder (no registry serves Microsoft.Owin here): the pipeline that
' WebApp.Start hands to Startup.Configuration, kept as a list of message handlers.
Imports System.Net
Imports System.Net.Http
Imports System.Threading
Imports System.Threading.Tasks

Namespace Owin.Builder

    Public Class AppBuilder
        Implements IAppBuilder

        Private ReadOnly _Properties As New Dictionary(Of String, Object)
        Private ReadOnly _Pipeline As New List(Of HttpMessageInvoker)

        Public ReadOnly Property Properties As IDictionary(Of String, Object) Implements IAppBuilder.Properties
            Get
                Return _Properties
            End Get
        End Property

        ''' <summary>
        ''' Unlike Microsoft.Owin's AppBuilder, which also accepts middleware delegates and types
        ''' and passes args to them, this stub accepts only message handlers or invokers, ignores
        ''' args and throws on anything else.
        ''' </summary>
        Public Function Use(middleware As Object, ParamArray args() As Object) As IAppBuilder Implements IAppBuilder.Use
            If TypeOf middleware Is HttpMessageInvoker Then
                _Pipeline.Add(DirectCast(middleware, HttpMessageInvoker))
            ElseIf TypeOf middleware Is HttpMessageHandler Then
                _Pipeline.Add(New HttpMessageInvoker(DirectCast(middleware, HttpMessageHandler), True))
            Else
                Throw New ArgumentException("This OWIN stand-in takes an HttpMessageHandler as a pipeline piece.", NameOf(middleware))
            End If
            Return Me
        End Function

        ''' <summary>Passes the request along the pipeline; the first answer other than 404 wins. An empty pipeline answers 404.</summary>
        Friend Async Function SendAsync(request As HttpRequestMessage, cancellationToken As CancellationToken) As Task(Of HttpResponseMessage)
            Dim response As HttpResponseMessage = Nothing
            For Each piece As HttpMessageInvoker In _Pipeline
                response = Await piece.SendAsync(request, cancellationToken).ConfigureAwait(False)
                If response IsNot Nothing AndAlso response.StatusCode <> HttpStatusCode.NotFound Then Exit For
            Next
            If response Is Nothing Then response = New HttpResponseMessage(HttpStatusCode.NotFound) With {.RequestMessage = request}
            Return response
        End Function

        Friend Sub DisposePipeline()
            For Each piece As HttpMessageInvoker In _Pipeline
                piece.Dispose()
            Next
            _Pipeline.Clear()
        End Sub

    End Class

End Namespace
