' Wraps a paged JSON news API. The constructor splits a base URL into a host root and query
' parameters, adds a default sort, and caches the story-list URI. GetStoriesAsync appends a
' relative start window and passes the URI to GetApiStoriesAsync, which walks offsets until the
' reported total is reached and gathers every page into one packet. SendApiRequestAsync and
' GetApiResponseAsync each add the apikey header and send through the shared HttpController
' instance; failures are reported to the optional callback. Image and audio URLs get extra pairs
' from _StoryImageQueryParams when that field holds parameters.
Imports GaldeLio.Common6.ModCalendar
Imports GaldeLio.Common6.ModDirFile
Imports GaldeLio.Common6.ModGeneral
Imports GaldeLio.MyriadCore6.ModConversion
Imports GaldeLio.MyriadMediaEngineCore6.DataModels
Imports GaldeLio.MyriadNewsDatabaseCore6.NinjaNews
Imports GaldeLio.Multimedia6.ModGraphics
Imports GaldeLio.MyriadNewsDatabaseCore6.My.Resources
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

Namespace LDRS
Public Class LDRSNewsNinja
    ''' <summary>
    ''' Each Forbidden response that carries a Retry-After delta adds this step to _requestDelay.
    ''' </summary>
    Private Const BACKOFF_STEP_MS As Integer = 25
    Private Const STORY_RETRY_COUNT As Integer = 3

    Private ReadOnly _ApiKey As String
    Private ReadOnly _HostRoot As String
    Private _StoryListQueryParams As LDRSQueryParams
    Private _StoryListUri As Uri
    Private _StoryImageQueryParams As LDRSQueryParams
    ''' <summary>
    ''' Pause between pages. It starts at 0, so pages are fetched back to back until the first
    ''' throttled response, and it only grows for the life of the instance.
    ''' </summary>
    Private _requestDelay As Integer 'ms
    Private _Callback As IHttpApiCallback = Nothing
    Private ReadOnly _JsonSettings As New JsonSerializerSettings() With {.DateTimeZoneHandling = DateTimeZoneHandling.Utc}

    Sub New(baseUrl As String, cb As IHttpApiCallback, apiKey As String)

        ' The base URL is decoded before it is parsed, so its query values are stored decoded and
        ' are later rebuilt into the story-list URI without re-encoding.
        Dim _BaseUrl = New Uri(WebUtility.UrlDecode(baseUrl))
        Dim query As String = _BaseUrl.Query.TrimStart("?"c)
        _HostRoot = _BaseUrl.Scheme & "://" & _BaseUrl.Authority & _BaseUrl.AbsolutePath
        _ApiKey = apiKey

        Dim queryPairs As New List(Of KeyValuePair(Of String, String))(10)
        Dim queryParts = query.Split("&"c)
        For Each queryPart As String In queryParts
            Dim queryPartPair = queryPart.Split("="c)
            ' Parts without exactly one "=" are discarded, for example "flag" or "q=a=b".
            If queryPartPair.Length = 2 Then
                queryPairs.Add(New KeyValuePair(Of String, String)(queryPartPair(0), queryPartPair(1)))
            End If
        Next

        _StoryListQueryParams = New LDRSQueryParams
        For Each queryPair In queryPairs
            _StoryListQueryParams.QueryParams.Add(queryPair.Key, New List(Of String) From {queryPair.Value})
        Next


        With _StoryListQueryParams.QueryParams
            ' Force a sort by 'versioncreated'
            If Not .ContainsKey("sort") Then
                .Add("sort", New List(Of String) From {"versioncreated:desc"})
            End If
        End With
        ' The URI is built once, after the default sort is added, and GetStoriesAsync reuses it
        ' for every call.
        _StoryListUri = GetStoryListUri()
        _Callback = cb
    End Sub

    Public Function GetImageUrl(url As String, width As Integer?) As String
        ' Every "/width/0" segment is replaced. A null, zero or negative width leaves the URL
        ' unchanged.
        If width.HasValue AndAlso width > 0 Then
            url = Regex.Replace(url, "/width/0", Function(m) $"/width/{width.Value.ToInvariantString}")
        End If

        If _StoryImageQueryParams?.QueryParams IsNot Nothing Then
            For Each queryParam In _StoryImageQueryParams.QueryParams
                For Each value In queryParam.Value
                    ' The first appended pair starts with "?" only if the URL has no query yet.
                    ' Later pairs use "&". Keys and values are appended without encoding.
                    If url.Contains("?") Then
                        url &= "&"
                    Else
                        url &= "?"
                    End If
                    url &= String.Format("{0}={1}", queryParam.Key, value)
                Next
            Next
        End If
        Return url
    End Function

    ''' <summary>
    ''' Appends the same parameters as GetImageUrl, with no width rewrite.
    ''' </summary>
    Public Function GetAudioUrl(url As String) As String
        If _StoryImageQueryParams?.QueryParams IsNot Nothing Then
            For Each queryParam In _StoryImageQueryParams.QueryParams
                For Each value In queryParam.Value
                    If url.Contains("?") Then
                        url &= "&"
                    Else
                        url &= "?"
                    End If
                    url &= String.Format("{0}={1}", queryParam.Key, value)
                Next
            Next
        End If
        Return url
    End Function

    Private Function GetStoryListUri() As Uri

        Dim queryFlattened As New List(Of KeyValuePair(Of String, String))(_StoryListQueryParams.QueryParams.Count)
        For Each queryDefinition In _StoryListQueryParams.QueryParams
            For Each queryValue In queryDefinition.Value
                queryFlattened.Add(New KeyValuePair(Of String, String)(queryDefinition.Key, queryValue))
            Next
        Next

        ' With no parameters the result ends in "/?", which is the case GetStoriesAsync checks
        ' with EndsWith("?") so that it does not add "&" directly after "?".
        Return New Uri(_HostRoot & "/?" & String.Join("&", queryFlattened.Select(Function(kvp As KeyValuePair(Of String, String)) $"{kvp.Key}={kvp.Value}")))
    End Function

    Public Async Function GetStoriesAsync(sinceUtc As Date?, ct As Threading.CancellationToken) As Task(Of LDRSNewsPacket)
        Dim storyUriString As String = _StoryListUri.ToString
        ' Builds a relative start such as "now-1d-2h-31m" for 1 day 2 h 30 min 40 s ago. Seconds
        ' are rounded up to a whole minute, so only a sinceUtc that is not in the past gives
        ' "now". A start already in the base URL wins.
        If sinceUtc IsNot Nothing AndAlso Not storyUriString.Contains("start=") Then
            Dim interval = Date.UtcNow - sinceUtc.Value
            interval = TimeSpan.FromMinutes(Math.Ceiling(interval.TotalMinutes))
            Dim intervalRelative = "now"
            ' Days is not capped, so a ten-day gap gives "now-10d". Zero parts are left out, so
            ' exactly two hours gives "now-2h".
            If interval.Days > 0 Then
                intervalRelative &= $"-{interval.Days}d"
            End If
            If interval.Hours > 0 Then
                intervalRelative &= $"-{interval.Hours}h"
            End If
            If interval.Minutes > 0 Then
                intervalRelative &= $"-{interval.Minutes}m"
            End If
            If Not storyUriString.EndsWith("?") Then storyUriString &= "&"c
            storyUriString &= $"start={intervalRelative}"
        End If
        Return Await GetApiStoriesAsync(New Uri(storyUriString), ct)
    End Function

    Public Async Function GetImageResponseAsync(url As String, width As Integer?, ct As Threading.CancellationToken) As Task(Of HttpResponseMessage)
        url = GetImageUrl(url, width)

        ' The response is read with ResponseHeadersRead and returned undisposed, so the caller
        ' reads the body stream and must dispose the response.
        Dim imageResponse As HttpResponseMessage = Await GetApiResponseAsync(url, ct)

        Return imageResponse
    End Function

    Private Async Function GetApiResponseAsync(url As String, ct As Threading.CancellationToken) As Task(Of HttpResponseMessage)
        ' Unlike SendApiRequestAsync, this sends no Accept header and does not check status codes
        ' or report to the callback.
        Using request As HttpRequestMessage = New HttpRequestMessage(HttpMethod.Get, url)
            request.Headers.Add("apikey", _ApiKey)
            Return Await HttpController.Instance.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, ct)
        End Using
    End Function

    ''' <summary>
    ''' Pages by offset. With Total 120 and Limit 50, it requests offsets 0, 50 and 100, then stops
    ''' because 150 &gt;= 120.
    ''' </summary>
    Private Async Function GetApiStoriesAsync(uri As Uri, ct As Threading.CancellationToken) As Task(Of LDRSNewsPacket)
        Dim qpStart As Integer = 0
        Dim lp As LDRSNewsPacket
        Dim lp2 As New LDRSNewsPacket With {.Items = New List(Of LDRSNewsStory)}
        Dim statusCode As Integer
        Dim sBody As String = Nothing

        Do
            lp = Nothing
            statusCode = 0
            ' The offset is joined with "&" because the story URI always carries a query from
            ' GetStoryListUri.
            Dim storyUriString As String = uri.ToString & $"&offset={qpStart.ToInvariantString}"

            Try
                Using rspMsg As HttpResponseMessage = Await SendApiRequestAsync(New Uri(storyUriString), ct)
                    statusCode = rspMsg.StatusCode
                    Select Case rspMsg.StatusCode
                        Case HttpStatusCode.OK
                        Case HttpStatusCode.Forbidden
                            If rspMsg.Headers.RetryAfter?.Delta.HasValue Then
                                Await Task.Delay(rspMsg.Headers.RetryAfter.Delta.Value, ct)
                                _requestDelay += BACKOFF_STEP_MS
                                ' Retries the same offset after the server's delay, with no cap on
                                ' the number of retries.
                                Continue Do
                            End If
                        Case Else
                            ' Any other status ends paging and keeps the items already gathered.
                            ' SendApiRequestAsync has already reported that status.
                            Exit Do
                    End Select
                    ' The body was buffered by SendApiRequestAsync through ResponseContentRead, so
                    ' this read does not wait on the network.
                    sBody = rspMsg.Content.ReadAsStringAsync.Result
                    If String.IsNullOrWhiteSpace(sBody) Then
                        _Callback?.OnApiRequestError(rspMsg.StatusCode, String.Format(InternetResources.NoContentReceivedFromValueRequestValueText, "LDRS News API", uri.ToString))
                        Exit Do
                    End If
                    lp = JsonConvert.DeserializeObject(Of LDRSNewsPacket)(sBody, _JsonSettings)
                End Using
            Catch ex As OperationCanceledException
            Catch ex As Exception
                ' statusCode is still 0 here if the send itself threw, because it is set only
                ' after a response arrives.
                _Callback?.OnApiRequestError(CType(statusCode, HttpStatusCode), String.Format(InternetResources.ExceptionReadingFromValueRequestValueText, "LDRS News API", ex.Message, uri.ToString))
                AppendException2(ex)
                Exit Do
            End Try
            ' After a cancellation, lp is still Nothing, so paging stops silently here and the
            ' partial packet is returned.
            If lp IsNot Nothing Then
                lp2.Total = lp.Total
                lp2.Items.AddRange(lp.Items)
                ' The next offset comes from the Limit the server reports, not from a value set by
                ' this class.
                qpStart += lp.Limit
                If qpStart >= lp2.Total Then
                    Exit Do
                ElseIf _requestDelay > 0 Then
                    Await Task.Delay(_requestDelay)
                End If
            Else
                Exit Do
            End If
        Loop

        ' Total comes from the last page that was read. If the first request fails, Items is empty
        ' and Total keeps its default.
        Return lp2
    End Function

    Private Async Function SendApiRequestAsync(uri As Uri, ct As Threading.CancellationToken) As Task(Of HttpResponseMessage)
        Using request = New HttpRequestMessage(HttpMethod.Get, uri)
            request.Headers.Add("Accept", "application/json")
            request.Headers.Add("apikey", _ApiKey)
            ' ResponseContentRead buffers the whole body before this returns.
            Dim response As HttpResponseMessage = Await HttpController.Instance.SendAsync(request, HttpCompletionOption.ResponseContentRead, ct)
            Select Case response.StatusCode
                Case HttpStatusCode.BadRequest
                    _Callback?.OnApiRequestError(response.StatusCode, String.Format(InternetResources.BadRequestReceivedFromValueRequestValueText, "LDRS News API", request.RequestUri.ToString))
                Case HttpStatusCode.Unauthorized
                    _Callback?.OnApiRequestError(response.StatusCode, String.Format(InternetResources.UnauthorizedReceivedFromValueRequestValueText, "LDRS News API", request.RequestUri.ToString))
                Case HttpStatusCode.Forbidden
                    ' A Forbidden with a Retry-After delta is not reported, because
                    ' GetApiStoriesAsync waits and retries in that case.
                    If response.Headers.RetryAfter Is Nothing OrElse Not response.Headers.RetryAfter.Delta.HasValue Then
                        _Callback?.OnApiRequestError(response.StatusCode, String.Format(InternetResources.ForbiddenReceivedFromValueRequestValueText, "LDRS News API", request.RequestUri.ToString))
                    End If
                Case HttpStatusCode.InternalServerError
                    _Callback?.OnApiRequestError(response.StatusCode, String.Format(InternetResources.InternalServerErrorReceivedFromValueRequestValueText, "LDRS News API", request.RequestUri.ToString))
                Case HttpStatusCode.GatewayTimeout
                    _Callback?.OnApiRequestError(response.StatusCode, String.Format(InternetResources.GatewayTimeoutReceivedFromValueRequestValueText, "LDRS News API", request.RequestUri.ToString))
                Case CType(593, HttpStatusCode)
                    _Callback?.OnApiRequestError(response.StatusCode, String.Format(InternetResources.CustomErrorCode593ReceivedFromValueRequestValueText, "LDRS News API", request.RequestUri.ToString))
                ' These statuses pass without a report. In GetApiStoriesAsync, NoContent and
                ' NotFound then end paging.
                Case HttpStatusCode.OK, HttpStatusCode.NoContent, HttpStatusCode.NotFound
                Case Else
                    _Callback?.OnApiRequestError(response.StatusCode, String.Format(InternetResources.UnexpectedResponseCode1ReceivedFromValueRequestValueText, "LDRS News API", response.StatusCode, request.RequestUri.ToString))
            End Select

            ' The response outlives the Using block, which disposes only the request, so the
            ' caller owns the response.
            Return response
        End Using
    End Function

End Class

End Namespace
