' Reads news stories from an HTTP news API that is configured by one base URL whose query string
' carries the API key and the filter parameters. The constructor splits that URL into a host root,
' the key and the filters, builds three parameter sets for the story list, full stories and
' images, and fixes the list URI once. GetPartialStoriesAsync pages through the list by offset and
' merges the pages into one packet. GetFullStoryAsync fetches one story by id and retries on
' failure. Both go through SendApiRequestAsync, which reports error statuses to the optional
' callback, and both share a rate-limit delay that grows each time the server asks for a later
' retry.
Option Strict On
Option Explicit On
Imports System.Net
Imports System.Net.Http
Imports System.Threading
Imports Newtonsoft.Json
Imports InternetResources = GaldeLio.MyriadNewsDatabaseCore6.My.Resources.InternetResources

Namespace PaMediaUk

    Public Class PANewsNinja

#Region "Constants"
        ''' <summary>
        ''' Milliseconds added to _requestDelay on each retry. Nothing in this class reduces the
        ''' delay, so after two rate-limited responses the list pages are fetched 50 ms apart.
        ''' </summary>
        Private Const BACKOFF_STEP_MS As Integer = 25
        ''' <summary>
        ''' Number of attempts of the Case Else kind after which GetApiFullStoryAsync gives up and
        ''' reports the failure. A rate-limited Forbidden with Retry-After does not count towards
        ''' it.
        ''' </summary>
        Private Const STORY_RETRY_COUNT As Integer = 3

#End Region

#Region "Fields"

        ''' <summary>
        ''' Taken from an "apikey" query parameter of the base URL, matched without regard to case.
        ''' If several are given the last one wins, and if none is given it stays Nothing.
        ''' </summary>
        Private _ApiKey As String
        ''' <summary>
        ''' Scheme, authority and path of the decoded base URL with its query dropped. List requests
        ''' append "/?" to it and story requests append "/{id}?".
        ''' </summary>
        Private _HostRoot As String

        ''' <summary>
        ''' Story list parameters: the base URL filters, plus defaults for profile, type and sort
        ''' that apply only when the base URL did not give those keys.
        ''' </summary>
        Private _StoryListQueryParams As PAQueryParams
        ''' <summary>
        ''' Built once at the end of the constructor. GetPartialStoriesAsync appends start and
        ''' offset to it with "&amp;", which works because the defaults guarantee that the URI
        ''' already has a query.
        ''' </summary>
        Private _StoryListUri As Uri
        Private _StoryQueryParams As PAQueryParams
        Private _StoryImageQueryParams As PAQueryParams
        Private _StoryUri As Uri

        ''' <summary>
        ''' Pause in milliseconds between list pages. It grows by BACKOFF_STEP_MS on each retry in
        ''' either request loop and is shared by all calls on this instance.
        ''' </summary>
        Private _requestDelay As Integer
        Private _Callback As IHttpApiCallback

#End Region


#Region "Constructor"

        Sub New(baseUrl As String, cb As IHttpApiCallback)

            ' Set first so that both request loops deserialise dates as UTC; the field itself is
            ' declared further down the class.
            _JsonSettings = New JsonSerializerSettings With {
                .DateTimeZoneHandling = DateTimeZoneHandling.Utc
                }

            ' The whole base URL is decoded before parsing, so parameter values are later written
            ' back into request URIs in decoded form and are not re-encoded.
            Dim url As New Uri(Net.WebUtility.UrlDecode(baseUrl))
            Dim query As String = url.Query.TrimStart("?"c)
            _HostRoot = $"{url.Scheme}://{url.Authority}{url.AbsolutePath}"

            Dim pairs As New List(Of KeyValuePair(Of String, String))(10)

            For Each param As String In query.Split("&"c)

                ' A pair with no "=" or with more than one "=", such as a value that itself
                ' contained an encoded "=", gives other than two parts and is dropped.
                Dim split As String() = param.Split("="c)
                If split.Length <> 2 Then
                    Continue For
                End If

                pairs.Add(New KeyValuePair(Of String, String)(split(0), split(1)))

            Next

            'filter api key and split filter parameters

            Dim filterParams As New Dictionary(Of String, List(Of String))(10)

            ' Repeated keys are gathered into one list, so "q=a&q=b" becomes q → [a, b] and later
            ' expands back into two q pairs.
            For Each param In pairs

                If param.Key.Equals("apikey", StringComparison.InvariantCultureIgnoreCase) Then
                    _ApiKey = param.Value
                Else
                    If Not filterParams.ContainsKey(param.Key) Then
                        filterParams.Add(param.Key, New List(Of String))
                    End If
                    filterParams(param.Key).Add(param.Value)
                End If

            Next

            'apply universal parameters to the seed first, they may be overwritten later
            _StoryListQueryParams = New PAQueryParams

            With _StoryListQueryParams
                ' The list request asks only for the paging totals and the summary fields of each
                ' item; the full text is fetched per story with the wider field list below.
                .FilterFields.AddRange(New String() {"total", "limit", "offset", "item(uri,type,versioncreated,issued,headline,links)"})
                For Each kvp As KeyValuePair(Of String, List(Of String)) In filterParams
                    .QueryParams.Add(kvp.Key, kvp.Value)
                Next
            End With

            'add missing base story list defaults

            With _StoryListQueryParams.QueryParams

                ' Each default is added only when the base URL did not supply the key. A base URL
                ' with "type=text" keeps its own type and still gets the default profile and sort.
                If Not .ContainsKey("profile") Then
                    .Add("profile", {"story", "advisory", "alert", "statement"}.ToList)
                End If

                If Not .ContainsKey("type") Then
                    .Add("type", {"text", "composite"}.ToList())
                End If

                If Not .ContainsKey("sort") Then
                    .Add("sort", {"issued:desc"}.ToList)
                End If

            End With

            _StoryQueryParams = New PAQueryParams

            With _StoryQueryParams
                .FilterFields.AddRange(New String() {"uri", "type", "profile", "version", "versioncreated", "issued", "headline", "usageterms", "links", "byline", "description_text", "body_text", "subject", "associations"})
                For Each kvp As KeyValuePair(Of String, List(Of String)) In filterParams
                    .QueryParams.Add(kvp.Key, kvp.Value)
                Next
            End With

            ' Images carry only the base URL filters, with no field list or defaults; GetImageUrl
            ' appends them to each image URL.
            _StoryImageQueryParams = New PAQueryParams

            For Each kvp As KeyValuePair(Of String, List(Of String)) In filterParams
                _StoryImageQueryParams.QueryParams.Add(kvp.Key, kvp.Value)
            Next

            ' Must run after the list parameters above are complete, because the URI is frozen
            ' here and is not rebuilt later.
            _StoryListUri = GetStoryListUri()

            _Callback = cb

        End Sub

#End Region


#Region "Public Functions"

        ''' <summary>
        ''' Builds "{root}/{storyId}?..." from the story parameters. Every value of every key
        ''' becomes its own pair, followed by one comma-joined fields pair and any sort and
        ''' pubstatus pairs. Neither the id nor the values are escaped, so storyId must already be a
        ''' valid path segment.
        ''' </summary>
        Private Function GetFullStoryUri(storyId As String) As Uri

            Dim pairs As New List(Of KeyValuePair(Of String, String))

            For Each kvp In _StoryQueryParams.QueryParams
                For Each v In kvp.Value
                    pairs.Add(New KeyValuePair(Of String, String)(kvp.Key, v))
                Next
            Next

            If HasItems(_StoryQueryParams.FilterFields) Then
                pairs.Add(New KeyValuePair(Of String, String)("fields", Join(_StoryQueryParams.FilterFields.ToArray, ",")))
            End If

            If HasItems(_StoryQueryParams.Sort) Then
                For Each v In _StoryQueryParams.Sort
                    pairs.Add(New KeyValuePair(Of String, String)("sort", v))
                Next
            End If

            'add the get statutes

            If HasItems(_StoryQueryParams.PubStatus) Then
                For Each v In _StoryQueryParams.PubStatus
                    ' Publication statuses are written by name in lower case.
                    pairs.Add(New KeyValuePair(Of String, String)("pubstatus", v.ToString.ToLower))
                Next
            End If

            Return New Uri($"{_HostRoot}/{storyId}?{String.Join("&", pairs.Select(Of String)(Function(kvp) $"{kvp.Key}={kvp.Value}").ToArray)}")

        End Function

        ''' <summary>
        ''' Same construction as GetFullStoryUri, but from the list parameters and with "/?" after
        ''' the root. Each list default becomes its own pair, for example
        ''' profile=story&amp;profile=advisory, and the fields pair becomes
        ''' fields=total,limit,offset,item(...).
        ''' </summary>
        Private Function GetStoryListUri() As Uri

            Dim pairs As New List(Of KeyValuePair(Of String, String))
            For Each kvp In _StoryListQueryParams.QueryParams
                For Each v In kvp.Value
                    pairs.Add(New KeyValuePair(Of String, String)(kvp.Key, v))
                Next
            Next

            If HasItems(_StoryListQueryParams.FilterFields) Then
                pairs.Add(New KeyValuePair(Of String, String)("fields", Join(_StoryListQueryParams.FilterFields.ToArray, ",")))
            End If

            If HasItems(_StoryListQueryParams.Sort) Then
                For Each v In _StoryListQueryParams.Sort
                    pairs.Add(New KeyValuePair(Of String, String)("sort", v))
                Next
            End If

            If HasItems(_StoryListQueryParams.PubStatus) Then
                For Each v In _StoryListQueryParams.PubStatus
                    pairs.Add(New KeyValuePair(Of String, String)("pubstatus", v.ToString.ToLower))
                Next
            End If

            Return New Uri($"{_HostRoot}/?{String.Join("&", pairs.Select(Of String)(Function(kvp) $"{kvp.Key}={kvp.Value}").ToArray)}")

        End Function

        ''' <summary>
        ''' Returns every list item the API reports, across all pages. When sinceUtc is given it is
        ''' turned into a relative start parameter on the list URI.
        ''' </summary>
        Public Async Function GetPartialStoriesAsync(sinceUtc As Date?, ct As Threading.CancellationToken) As Task(Of PANewsPacket)

            '15/08/2024 10:19
            'we using the TWO v two version of the endpoint, so all we are using filter fields for is to list which fields to return

            Dim uriStr As String = _StoryListUri.ToString

            If sinceUtc.HasValue Then

                ' Builds a relative start such as "now-1d-3h-20m" for 1 day 3 hours 20 minutes
                ' ago. Seconds are rounded up to a whole minute, so only a sinceUtc that is not in
                ' the past gives plain "now".
                Dim deltaTime As TimeSpan = Date.UtcNow.Subtract(sinceUtc.Value)
                ' For example, 90 minutes 12 seconds ago becomes 91 minutes, so startStr is
                ' "now-1h-31m". Days, hours and minutes are separate components, so 25 hours gives
                ' "now-1d-1h".
                deltaTime = TimeSpan.FromMinutes(Math.Ceiling(deltaTime.TotalMinutes))
                Dim startStr As String = "now"
                If deltaTime.Days > 0 Then
                    startStr &= $"-{deltaTime.Days}d"
                End If
                If deltaTime.Hours > 0 Then
                    startStr &= $"-{deltaTime.Hours}h"
                End If
                If deltaTime.Minutes > 0 Then
                    startStr &= $"-{deltaTime.Minutes}m"
                End If

                uriStr &= $"&start={startStr}"

            End If

            Debug.Print("FROM : " & uriStr)

            Return Await GetApiPartialStoriesAsync(New Uri(uriStr), ct)

        End Function

        ''' <summary>
        ''' Fetches one story by id; headline is used only in log and error messages. Returns
        ''' Nothing when the story is missing, when rate limiting comes without Retry-After, when
        ''' retries run out, on cancellation or on an exception.
        ''' </summary>
        Public Async Function GetFullStoryAsync(id As String,
                                                headline As String,
                                                ct As Threading.CancellationToken) As Task(Of PANewsStory)

            'the id is defined in the href from reading the story list
            Dim uriStr As Uri = GetFullStoryUri(id)

            Return Await GetApiFullStoryAsync(uriStr, headline, ct)

        End Function

#End Region

#Region "Image Url"

        ''' <summary>
        ''' Appends "width={n}&amp;dpr=1" when width is positive, then every image parameter,
        ''' choosing "?" or "&amp;" by whether the URL already has a query. For example, ".../img"
        ''' with width 300 and filter q=x becomes ".../img?width=300&amp;dpr=1&amp;q=x". Values are
        ''' appended as stored, without escaping.
        ''' </summary>
        Public Function GetImageUrl(url As String, width As Integer?) As String

            If width.HasValue AndAlso width > 0 Then

                If url.Contains("?"c) Then
                    url &= "&"
                Else
                    url &= "?"
                End If

                url &= $"width={ToInvariantString(width.Value)}&dpr=1"

            End If

            If _StoryImageQueryParams?.QueryParams IsNot Nothing Then

                'needs optimising

                For Each kvp In _StoryImageQueryParams.QueryParams
                    For Each v In kvp.Value
                        If url.Contains("?"c) Then
                            url &= "&"
                        Else
                            url &= "?"
                        End If
                        url &= $"{kvp.Key}={v}"
                    Next
                Next

            End If

            Return url

        End Function

#End Region


#Region "Image Response"

        ''' <summary>
        ''' The caller owns the returned response and must dispose it. Because only the headers are
        ''' read before returning, the content is still streamed from the connection.
        ''' </summary>
        Public Async Function GetImageResponseAsync(url As String, width As Integer?, ct As Threading.CancellationToken) As Task(Of HttpResponseMessage)

            'apply parameters for image fetch
            url = GetImageUrl(url, width)

            Return Await GetApiResponseAsync(url, ct)

        End Function

#End Region

#Region "Request Methods"

        ''' <summary>
        ''' Unlike SendApiRequestAsync, this sends no Accept header, reports no status codes to the
        ''' callback and returns as soon as the headers arrive.
        ''' </summary>
        Private Async Function GetApiResponseAsync(url As String,
                                            ct As CancellationToken) As Task(Of HttpResponseMessage)

            Using req As New HttpRequestMessage(HttpMethod.Get, url)
                req.Headers.Add("apikey", _ApiKey)
                Return Await HttpController.Instance.SendAsync(req, HttpCompletionOption.ResponseHeadersRead, ct)
            End Using

        End Function

        ''' <summary>
        ''' Requests the list page by page with a growing offset and adds each page's items to one
        ''' packet until the offset reaches the reported total. For example, total 250 with page
        ''' limit 100 requests offsets 0, 100 and 200, then 300 ≥ 250 ends the loop. Any failure
        ''' stops paging and returns the items gathered so far, so a caller may receive fewer items
        ''' than Total.
        ''' </summary>
        Private Async Function GetApiPartialStoriesAsync(uri As Uri, ct As CancellationToken) As Task(Of PANewsPacket)

            'page as needed until we have them all, then return
            'this will have a usefully large page size by default

            Dim startIndex As Integer = 0
            Dim uriStr As String
            Dim json As String = Nothing
            Dim result As PANewsPacket = Nothing
            Dim packet As New PANewsPacket With {
                .Items = New List(Of PANewsStory)
            }
            Dim callImg As Integer = 0

            Do

                ' Reset on each pass so that a failed page leaves result Nothing and ends the loop
                ' at the check below, rather than reusing the previous page.
                result = Nothing
                json = Nothing
                callImg = 0

                'how to page past the first version? just look at the first 100

                uriStr = uri.ToString & $"&offset={ToInvariantString(startIndex)}"
                Debug.Print("FROM : " & uriStr)

                Try

                    ' The offset is appended to the original uri each time, not to the previous
                    ' page's URI, so offsets never accumulate.
                    Using response As HttpResponseMessage = Await SendApiRequestAsync(New Uri(uriStr), ct)

                        callImg = CInt(response.StatusCode)
                        Select Case response.StatusCode

                            Case HttpStatusCode.OK

                                ' Blocking on Result does not wait on the network here, because
                                ' SendApiRequestAsync reads the whole body before returning.
                                json = response.Content.ReadAsStringAsync.Result

                                If Not String.IsNullOrWhiteSpace(json) Then
                                    result = JsonConvert.DeserializeObject(Of PANewsPacket)(json, _JsonSettings)
                                Else
                                    _Callback?.OnApiRequestError(response.StatusCode, String.Format(InternetResources.NoContentReceivedFromValueRequestValueText, "PA Media API", uri.ToString))
                                End If

                            ' Forbidden with a Retry-After delay waits that long and re-requests
                            ' the same offset, since Continue Do skips the advance below.
                            ' Forbidden without one, and every other status, leaves result Nothing
                            ' and ends paging.
                            Case Net.HttpStatusCode.Forbidden

                                'this is how errors manifest from the server

                                If response.Headers.RetryAfter?.Delta IsNot Nothing Then

                                    Debug.Print($"X-RateLimit-Limit {response.Headers.GetValues("X-RateLimit-Limit").First} , X-RateLimit-Remaining  {response.Headers.GetValues("X-RateLimit-Limit").First}, Retry-After  {response.Headers.RetryAfter?.Delta}")
                                    ___BRDebug.Append2(DebugMode.DebugModeNotice, $"The number of requests to PA Media has been exceeded for now, retrying after {response.Headers.RetryAfter?.Delta.Value.TotalSeconds} seconds after request {uri.ToString}.")

                                    ' Passing ct lets cancellation during the wait raise
                                    ' OperationCanceledException, which ends the loop with the
                                    ' pages gathered so far.
                                    Await Task.Delay(response.Headers.RetryAfter.Delta.Value, ct)

                                    'ok we got some delay back, get the killer back in the hole
                                    _requestDelay += BACKOFF_STEP_MS
                                    Continue Do

                                End If

                        End Select

                    End Using

                Catch ex1 As OperationCanceledException

                    ' Cancellation is not reported; the packet built so far is returned.
                    Exit Do

                Catch ex2 As Exception

                    ' callImg holds the last status read, or 0 if the exception came before any
                    ' response.
                    _Callback?.OnApiRequestError(CType(callImg, HttpStatusCode), String.Format(InternetResources.ExceptionReadingFromValueRequestValueText, "PA Media API", ex2.Message, uri.ToString))
                    ___BRDebug.AppendException2(ex2)
                    'thing to do is to stop worrying and grab what we have
                    Exit Do

                End Try

                If result Is Nothing Then
                    Exit Do
                End If

                'add to parts
                packet.Total = result.Total
                ' Total is overwritten by every page, so the loop ends against the latest count
                ' the server reported.
                packet.Items.AddRange(result.Items)

                'advance 
                startIndex += result.Limit

                'are we finished?
                If startIndex >= packet.Total Then
                    Exit Do
                End If

                'small delay? no need at the moment
                If _requestDelay > 0 Then
                    ' No token is passed here, so a pending pause finishes before cancellation is
                    ' noticed at the next request.
                    Await Task.Delay(_requestDelay)
                End If

            Loop

            'return all our parts
            Return packet

        End Function

        ''' <summary>
        ''' Set in the constructor and used by both request loops.
        ''' </summary>
        Private _JsonSettings As JsonSerializerSettings
        ''' <summary>
        ''' Requests one story until it is read, found missing or given up on. Forbidden with a
        ''' Retry-After waits and retries without limit, while other unexpected statuses retry at
        ''' once, up to STORY_RETRY_COUNT attempts. The growth of _requestDelay here affects only
        ''' the pauses between list pages.
        ''' </summary>
        Private Async Function GetApiFullStoryAsync(uri As Uri, headline As String,
                                                    ct As CancellationToken) As Task(Of PANewsStory)

            Dim callImg As Integer
            Dim json As String = Nothing
            Dim result As PANewsStory = Nothing
            Dim retries As Integer = 0

            Do

                result = Nothing
                json = Nothing

                Try

                    Using response As HttpResponseMessage = Await SendApiRequestAsync(uri, ct)

                        callImg = CInt(response.StatusCode)
                        ' SendApiRequestAsync already reports most error statuses, so a story
                        ' failing with 500 three times produces three reports from there plus the
                        ' final one from this method.
                        Select Case response.StatusCode

                            Case Net.HttpStatusCode.Forbidden

                                'this is how errors manifest from the server

                                'if the status is Forbidden and there is a RetryAfter amount of seconds
                                ' we wait and try again

                                If response.Headers.RetryAfter?.Delta IsNot Nothing Then

                                    Dim msg As String = String.Format(InternetResources.RateLimitedByValueRetryingAfterValueSecondsRequestText,
                                                                      "PA Media API",
                                                                      response.Headers.RetryAfter.Delta.Value.TotalSeconds, uri.ToString)

                                    ___BRDebug.Append2(DebugMode.DebugModeNotice, msg)

                                    Await Task.Delay(response.Headers.RetryAfter.Delta.Value, ct)

                                    'ok we got some delay back, get the killer back in the hole
                                    _requestDelay += BACKOFF_STEP_MS
                                    Continue Do

                                End If

                                ' A Forbidden without Retry-After was already reported by
                                ' SendApiRequestAsync, so this just returns Nothing.
                                Exit Do

                            Case Net.HttpStatusCode.OK

                                callImg = CInt(response.StatusCode)
                                json = response.Content.ReadAsStringAsync.Result

                                If Not String.IsNullOrWhiteSpace(json) Then
                                    result = JsonConvert.DeserializeObject(Of PANewsStory)(json, _JsonSettings)
                                Else

                                    ___BRDebug.Append2(DebugMode.DebugModeNotice, String.Format(InternetResources.NoContentReceivedFromValueHTTPResponseCodeValueRequestText, "PA Media API", response.StatusCode, vbLf, uri.ToString))

                                End If

                                Exit Do

                            Case Net.HttpStatusCode.NotFound

                                'break out with nothing
                                ' A missing story is only logged, not passed to the callback.
                                ___BRDebug.Append2(DebugMode.DebugModeNotice, String.Format(My.Resources.NewsResources.StoryNotFoundInValueHTTP404StoryHeadlineText, "PA Media API", headline, uri.ToString))
                                Exit Do

                            ' Also covers NoContent and any status SendApiRequestAsync treats as
                            ' an error, such as BadRequest or Unauthorized; each counts as one
                            ' attempt.
                            Case Else

                                'retry, then error and return empty
                                retries += 1
                                ' retries reaches 3 only on the third failing attempt, so the
                                ' request is sent three times in total before the error is
                                ' reported.
                                If retries = STORY_RETRY_COUNT Then

                                    _Callback?.OnApiRequestError(
                                        response.StatusCode,
                                        String.Format(My.Resources.NewsResources.FailedToReadStoryValueFromValueAfterValueAttemptsRequestText, "PA Media API", headline, retries, uri.ToString))

                                    Exit Do

                                Else
                                    _requestDelay += BACKOFF_STEP_MS
                                    Continue Do

                                End If

                        End Select

                    End Using

                Catch ex1 As OperationCanceledException

                    Exit Do

                Catch ex2 As Exception

                    _Callback?.OnApiRequestError(CType(callImg, HttpStatusCode), String.Format(InternetResources.ExceptionReadingFromValueRequestValueText, "PA Media API", ex2.Message, uri.ToString))
                    ___BRDebug.AppendException2(ex2)
                    'thing to do is to stop worrying and grab what we have
                    'just return nothing
                    Exit Do

                End Try

            Loop

            Return result

        End Function

        ''' <summary>
        ''' Sends a GET with the Accept and apikey headers, buffers the whole body and reports error
        ''' statuses to the callback. It returns the response in every case, leaving both the
        ''' decision to retry and the disposal to the caller.
        ''' </summary>
        Private Async Function SendApiRequestAsync(uri As Uri, ct As CancellationToken) As Task(Of HttpResponseMessage)

            Dim response As HttpResponseMessage

            Using req As New HttpRequestMessage(HttpMethod.Get, uri)
                req.Headers.Add("Accept", "application/json") 'just in case
                req.Headers.Add("apikey", _ApiKey)
                response = Await HttpController.Instance.SendAsync(req, HttpCompletionOption.ResponseContentRead, ct)
            End Using

            Select Case response.StatusCode

                Case HttpStatusCode.BadRequest

                    _Callback?.OnApiRequestError(response.StatusCode, String.Format(InternetResources.BadRequestReceivedFromValueRequestValueText, "PA Media API", response.RequestMessage.RequestUri.ToString))

                Case HttpStatusCode.Unauthorized

                    _Callback?.OnApiRequestError(response.StatusCode, String.Format(InternetResources.UnauthorizedReceivedFromValueRequestValueText, "PA Media API", response.RequestMessage.RequestUri.ToString))

                Case HttpStatusCode.Forbidden

                    'same as above and API have done something weird
                    If response.Headers.RetryAfter Is Nothing OrElse response.Headers.RetryAfter?.Delta Is Nothing Then
                        _Callback?.OnApiRequestError(response.StatusCode, String.Format(InternetResources.ForbiddenReceivedFromValueRequestValueText, "PA Media API", response.RequestMessage.RequestUri.ToString))
                    End If

                Case HttpStatusCode.InternalServerError

                    _Callback?.OnApiRequestError(response.StatusCode, String.Format(InternetResources.InternalServerErrorReceivedFromValueRequestValueText, "PA Media API", response.RequestMessage.RequestUri.ToString))

                Case HttpStatusCode.GatewayTimeout

                    _Callback?.OnApiRequestError(response.StatusCode, String.Format(InternetResources.GatewayTimeoutReceivedFromValueRequestValueText, "PA Media API", response.RequestMessage.RequestUri.ToString))

                ' Status 593 has no named HttpStatusCode member, so it is matched by casting the
                ' number and is reported with its own message.
                Case CType(593, HttpStatusCode)

                    _Callback?.OnApiRequestError(response.StatusCode, String.Format(InternetResources.CustomErrorCode593ReceivedFromValueRequestValueText, "PA Media API", response.RequestMessage.RequestUri.ToString))

                ' OK, NoContent and NotFound pass without a report, and the callers decide what an
                ' empty or missing result means.
                Case HttpStatusCode.OK

                Case HttpStatusCode.NoContent

                    'story or list has no result

                Case HttpStatusCode.NotFound

                    'never seen this from PA Media- but the story or list does not exist

                Case Else

                    _Callback?.OnApiRequestError(response.StatusCode, String.Format(InternetResources.UnexpectedResponseCode1ReceivedFromValueRequestValueText, "PA Media API", response.StatusCode, response.RequestMessage.RequestUri.ToString))

            End Select

            'done!

            Return response

        End Function

#End Region


    End Class

End Namespace
