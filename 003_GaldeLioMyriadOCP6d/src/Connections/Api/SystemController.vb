Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadDatabaseCore6.Connections

Namespace Connections.Api
    Public Class SystemController
        Inherits ApiController

        ''' <summary>
        ''' A new watcher is created for each controller instance and is given that instance.
        ''' </summary>
        Private ReadOnly MetricsWatcher As ObjectWatcher = New ObjectWatcher(Me)

        ''' <summary>
        ''' Both attributes apply, and the API key only needs read permission, as on the other two
        ''' endpoints in this controller.
        ''' </summary>
        <HttpGet>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=False)>
        Public Function GetLocalTime() As ObjectResult(Of DateTime)
            ' Returns the server's local clock, while GetUtcTime returns the same instant in UTC.
            Return New ObjectResult(Of DateTime)(DateTime.Now)
        End Function

        <HttpGet>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=False)>
        Public Function GetUtcTime() As ObjectResult(Of DateTime)
            Return New ObjectResult(Of DateTime)(DateTime.UtcNow)
        End Function

        <HttpGet>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=False)>
        Public Function GetComputerName() As StringResult
            Return New StringResult(Environment.MachineName)
        End Function
    End Class
End Namespace
