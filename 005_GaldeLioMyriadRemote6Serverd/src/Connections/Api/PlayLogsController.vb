' Exposes read-only play log data over HTTP: one action counts the matching entries, the other
' returns them as export items. Both need authorization and accept an API key or user token
' without write permission. Both read from the current RemoteEditEngine's internal database and
' answer 503 when it is unavailable.
Imports System.Net
Imports System.Web.Http
Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6


Namespace Connections.Api
Public Class PlayLogsController
    Inherits ApiController


    <HttpGet>
    <Authorize>
    <MyriadDatabaseCore6.Connections.AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
    Public Async Function ReadTotalItemsPlayCount(<FromUri> ByVal params As IPlayLog.ReadDisplayItemsParams) As Task(Of IntegerResult)

        ' Failing here with 503 stops the request before the database property is dereferenced.
        If RemoteEditEngine.Current.InternalMyriadDatabase Is Nothing Then Throw New HttpResponseException(HttpStatusCode.ServiceUnavailable)

        ' Params are passed as bound, with none of the default date range that ReadPlayLogs
        ' applies.
        Return Await RemoteEditEngine.Current.InternalMyriadDatabase.PlayLog.ReadItemCountAsync(params)

    End Function


    <HttpGet>
    <Authorize>
    <MyriadDatabaseCore6.Connections.AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
    Public Async Function ReadPlayLogs(<FromUri> ByVal params As IPlayLog.ReadDisplayItemsParams) As Task(Of ObjectResult(Of List(Of Reports.PlayLogExportItem)))

        If RemoteEditEngine.Current.InternalMyriadDatabase Is Nothing Then Throw New HttpResponseException(HttpStatusCode.ServiceUnavailable)

        ' Without parameters, today's log in server local time is returned, converted to UTC. The
        ' end is one second before the next local midnight, so the range covers local midnight to
        ' 23:59:59 inclusive. A request without a query still binds an empty params object.
        If params Is Nothing OrElse String.IsNullOrEmpty(Request.RequestUri.Query) Then params = New IPlayLog.ReadDisplayItemsParams() With {.StationId = 0, .StartDateTimeUtc = Date.Now.Date.ToUniversalTime, .EndDateTimeUtc = Date.Now.Date.AddDays(1).AddSeconds(-1).ToUniversalTime(), .LocationId = -1}

        Dim result = Await RemoteEditEngine.Current.InternalMyriadDatabase.PlayLog.ReadDisplayItemsAsync(params, Nothing, True)

        ' A null read is reported through FailMessage, not an HTTP error status, so callers must
        ' check it.
        If result Is Nothing Then Return New ObjectResult(Of List(Of Reports.PlayLogExportItem)) With {.FailMessage = Core.My.Resources.RESStringResources.FailedToReadItemsFromDatabaseText}

        ' Each log entry maps to one export item, keeping the database order.
        Dim items = result.Select(Function(item) New Reports.PlayLogExportItem(item)).ToList()

        Return New ObjectResult(Of List(Of Reports.PlayLogExportItem))(items)

    End Function


End Class
End Namespace
