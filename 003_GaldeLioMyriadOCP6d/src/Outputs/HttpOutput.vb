Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.Sockets
Imports System.Reflection
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadDatabaseCore6.OCP.Outputs
Imports GaldeLio.MyriadCore6.Ocp
Imports GaldeLio.MyriadDatabaseCore6.Outputs
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadOCP6d.Formats

Namespace Outputs
    ''' <summary>
    ''' Sends text built from the output's tag template to a configured web endpoint.
    ''' DoUpdateOutputWorkAsync builds and picks the text, splits it into parts and passes each part
    ''' to SendStringAsync. SendStringAsync shapes a GET, POST or PUT request and sends it through
    ''' SendHttpRequestAsync, either at once or after the configured delay. Results are reported
    ''' through Status and UpdateStatus. LastUpdateText keeps the text that was last processed so
    ''' that unchanged text can be skipped.
    ''' </summary>
    Public Class HttpOutput
        Inherits OcpOutputBase

        ''' <summary>
        ''' Kept for the lifetime of the output and used only to pick one entry when several
        ''' candidate strings are available.
        ''' </summary>
        Private ReadOnly _Random As New Random

        Public Sub New()
            Me.Settings = New HttpOutputSettings
            ' The default template is a query string, which suits GET mode, where the processed
            ' text is appended straight onto the URL.
            Me.Settings.SimpleTextFormat = "?a=<OCP_NOW_ARTISTNAMES>&t=<OCP_NOW_ITEMTITLE>&l=<OCP_NOW_MEDIA_URL>&p=<OCP_NOW_MEDIA_PICTUREFILENAME>"
            Me.Settings.OutputTypeReference = "HTTP"
            ' On by default, so an empty processed result still counts as something to send.
            Me.Settings.UpdateWhenEmpty = True
            Me.Settings.Name = "HTTP"
        End Sub

        ''' <inheritdoc />
        Public Overrides Sub StartupOutput()
            MyBase.StartupOutput()
        End Sub

        ''' <inheritdoc />
        Public Overrides Sub ShutdownOutput()
            MyBase.ShutdownOutput()
        End Sub

        ''' <inheritdoc />
        Public Overrides ReadOnly Property OutputType As OutputTypeEnum
            Get
                Return OutputTypeEnum.HttpOut
            End Get
        End Property

        ''' <summary>
        ''' Shadows the base property with the HTTP-specific settings type. The getter converts
        ''' whatever MyBase.Settings holds to HttpOutputSettings.
        ''' </summary>
        Public Shadows Property Settings As HttpOutputSettings
            Get
                Return MyBase.Settings
            End Get
            Set(value As HttpOutputSettings)
                MyBase.Settings = value
                NotifyPropertyChanged("Settings")
                NotifyPropertyChanged("DestinationText")
                ' Clears the record of the last update time whenever the settings object is
                ' replaced.
                Me.LastUpdateUtc = DateTime.MinValue
            End Set
        End Property

        Public Overrides Sub LoadFromXElement(el As XElement)
            ' The base settings are read first. Missing elements then fall back to these defaults:
            ' port 80, plain HTTP, GET, an empty host, URL and token, the delay switched off and a
            ' 20 second delay value.
            MyBase.LoadFromXElement(el)
            Me.Settings.Host = ReadSettingFromXml(el, "host", "")
            Me.Settings.Port = ReadSettingFromXml(el, "port", 80)
            Me.Settings.Protocol = ReadSettingFromXml(el, "protocol", HttpOutputSettings.HttpProtocolEnum.HTTP)
            Me.Settings.Method = ReadSettingFromXml(el, "method", HttpOutputSettings.HttpRequestTypeEnum.GET)
            Me.Settings.Url = ReadSettingFromXml(el, "url", "")
            Me.Settings.UseQueryStringInPostMode = ReadSettingFromXml(el, "useQueryStringInPostMode", False)
            Me.Settings.BearerToken = ReadSettingFromXml(el, "bearerToken", "")
            Me.Settings.UseSendDelay = ReadSettingFromXml(el, "useSendDelay", False)
            Me.Settings.SendDelay = ReadSettingFromXml(el, "sendDelay", TimeSpan.FromSeconds(20))
        End Sub

        ''' <summary>
        ''' Writes the same element names that LoadFromXElement reads. Url and BearerToken use ?. so
        ''' that a Nothing value adds Nothing, which XElement.Add ignores. On the next load they
        ''' then fall back to an empty string.
        ''' </summary>
        Public Overrides Function ToXElement() As XElement
            Dim root = MyBase.ToXElement()
            With root
                .Add(Settings.Host.ToXElementCData("host"))
                .Add(Settings.Port.ToXElement("port"))
                .Add(Settings.Protocol.ToXElement("protocol"))
                .Add(Settings.Method.ToXElement("method"))
                .Add(Settings.Url?.ToXElement("url"))
                .Add(Settings.UseQueryStringInPostMode.ToXElement("useQueryStringInPostMode"))
                .Add(Settings.BearerToken?.ToXElement("bearerToken"))
                .Add(Settings.UseSendDelay.ToXElement("useSendDelay"))
                .Add(Settings.SendDelay.ToXElement("sendDelay"))
            End With
            Return root
        End Function

        ''' <summary>
        ''' Expects str to be already encoded for the chosen method. Any method setting other than
        ''' POST or PUT produces a GET request.
        ''' </summary>
        Public Async Function SendStringAsync(str As String, ct As Threading.CancellationToken) As Task
            Dim url = Settings.UriBuilder.Uri.AbsoluteUri

            Dim request As New HttpRequestMessage
            Select Case Settings.Method
                Case HttpOutputSettings.HttpRequestTypeEnum.POST
                    request.Method = HttpMethod.Post
                Case HttpOutputSettings.HttpRequestTypeEnum.PUT
                    request.Method = HttpMethod.Put
                Case Else
                    request.Method = HttpMethod.Get
            End Select

            If Settings.RequireCredentials Then
                ' A non-empty bearer token takes precedence; in VB a Nothing token compares as
                ' empty here. Otherwise Basic credentials are the base64 of the UTF-8 bytes of
                ' "username:password", so "u:p" becomes "dTpw".
                If Settings.BearerToken > "" Then
                    request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", Settings.BearerToken)
                Else
                    Dim userPass As String = $"{Settings.Username}:{Settings.Password}"
                    Dim encoded As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(userPass), Base64FormattingOptions.None)
                    request.Headers.Authorization = New AuthenticationHeaderValue("Basic", encoded)
                End If
            End If


            ' appending this to the user agent
            Dim versionInfo = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location)
            ' The product name and this assembly's file version are sent as the User-Agent.
            request.Headers.Add("User-Agent", $"GaldeLio Myriad OCP v6 (version {versionInfo.FileVersion})")

            ' In GET mode, or POST with UseQueryStringInPostMode, the text is concatenated
            ' directly onto the URL, so it must carry its own leading "?" as the default template
            ' does. Every other case sends the text as the request body.
            If Settings.Method = HttpOutputSettings.HttpRequestTypeEnum.GET OrElse (Settings.Method = HttpOutputSettings.HttpRequestTypeEnum.POST AndAlso Settings.UseQueryStringInPostMode) Then
                url &= str
            Else
                request.Content = New StringContent(str)
                ' StringContent sets a text/plain content type by default; clearing it first
                ' leaves only the single Content-Type added below.
                request.Content.Headers.Clear()

                'attempting to establish if the string is a json object.
                'if it is, set the content type, so that ajax and other requests
                'are nice and happy.
                If str.StartsWith("{", StringComparison.InvariantCultureIgnoreCase) Then
                    ' looks rather like we have json
                    request.Content.Headers.Add("Content-Type", "application/json")
                Else
                    ' assuming it's a form and NOT multi-part
                    request.Content.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                End If

            End If

            ' The URI is built only after the GET branch has appended the text. A malformed result
            ' throws here, before any send or delay starts.
            request.RequestUri = New Uri(url)

            ' The delay applies only when it is enabled and positive. That path is not awaited:
            ' SendStringAsync returns at once, and the background task reports its own result
            ' through Status and UpdateStatus. Cancellation during the wait or the send ends it
            ' without any status change. On the immediate path, errors reach the caller.
            If Settings.UseSendDelay AndAlso Settings.SendDelay > TimeSpan.Zero Then
                Me._SendingIsDelayed = True
                Task.Run(
                    Async Function()
                        Try
                            Await Task.Delay(Settings.SendDelay, ct)
                            Await SendHttpRequestAsync(request, ct)
                            Me.Status = UpdateStatusEnum.DelayedSent
                        Catch ex As TaskCanceledException
                            ' do nothing here
                        Catch ex As OperationCanceledException
                            ' do nothing here
                        Catch ex As OCPException
                            Me.Status = UpdateStatusEnum.FaultedDelayed
                            Me.UpdateStatus = New OutputStatus(ex.HResult, ex.Message, "")
                        Catch ex As Exception
                            Me.Status = UpdateStatusEnum.FaultedDelayed
                            Me.UpdateStatus = New OutputStatus(ex.HResult, ex.Message, "")
                        Finally
                            ' The background task owns the request and disposes it after the send,
                            ' a failure or a cancellation.
                            request?.Dispose()
                        End Try
                    End Function)
            Else
                Me._SendingIsDelayed = False
                Try
                    Await SendHttpRequestAsync(request, ct)
                Finally
                    request?.Dispose()
                End Try
            End If

        End Function

        ''' <summary>
        ''' Cancellation is checked before anything goes out. An OCPException is rethrown untouched
        ''' so it is not wrapped twice. Any other failure, such as a timeout or connection error, is
        ''' wrapped into an OCPException carrying its message, full text, inner exception and
        ''' HResult.
        ''' </summary>
        Private Async Function SendHttpRequestAsync(request As HttpRequestMessage, ct As Threading.CancellationToken) As Task
            ct.ThrowIfCancellationRequested()
            Try

                ' ResponseHeadersRead lets SendAsync finish once the headers arrive; the body is
                ' then read separately below, whatever the status code.
                Using res = Await HttpController.GetCustomAnySSLHttpClient().SendAsync(request, HttpCompletionOption.ResponseHeadersRead, ct)
                    ' we can get the actual reply (in case of all errors)

                    Const bufferSize As Integer = 65536

                    ' A 404 reply, for example, gives the title "(404) NotFound" from the enum
                    ' name and the description "(404) Not Found" from the reason phrase.
                    Dim statusTitle = $"({CInt(res.StatusCode)}) {res.StatusCode}"
                    Dim statusDesc = $"({CInt(res.StatusCode)}) {res.ReasonPhrase}"

                    Dim body As String
                    Dim buffer(bufferSize - 1) As Char
                    Dim charsRead As Integer

                    Using sr = New IO.StreamReader(Await res.Content.ReadAsStreamAsync())
                        ' ReadBlockAsync reads until the buffer is full or the stream ends, so at
                        ' most 65536 characters of the reply are kept and anything further is
                        ' ignored.
                        charsRead = Await sr.ReadBlockAsync(buffer, 0, buffer.Length)
                    End Using


                    body = New String(buffer, 0, charsRead)

                    If res.IsSuccessStatusCode Then
                        Me.UpdateStatus = New OutputStatus(0, statusTitle, body) 'this is to catch the last title sent.
                    Else
                        ' A non-success reply becomes an OCPException that carries the status code
                        ' and the captured body, so the caller can report the server's own error
                        ' text.
                        Throw New OCPException(statusTitle, statusDesc, body, res.StatusCode)
                    End If

                End Using

            Catch ex As OCPException
                Throw
            Catch ex As Exception
                Throw New OCPException(ex.Message, ex.ToString, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), ""), ex.HResult)
            End Try
        End Function


        ''' <summary>
        ''' Builds the candidate strings, chooses one, and sends each "####"-separated part through
        ''' SendStringAsync. LastUpdateText is updated afterwards.
        ''' </summary>
        Protected Overrides Async Function DoUpdateOutputWorkAsync(updateMode As ForceUpdateModeEnum, ct As Threading.CancellationToken) As Task

            Dim lines As List(Of String) = Nothing

            ' GET, and POST with UseQueryStringInPostMode, keep URL encoding. PUT always uses JSON
            ' encoding. A POST that sends a body uses JSON encoding only when the template starts
            ' with "{", matching the Content-Type check in SendStringAsync.
            Dim str_encoding As OcpStringEncodingEnum = OcpStringEncodingEnum.UrlEncode
            Select Case Settings.Method
                Case HttpOutputSettings.HttpRequestTypeEnum.POST
                    If Not Settings.UseQueryStringInPostMode Then
                        ' in post mode 0, if the SimpleTextFormat is actual JSON, then we should
                        ' encode it properly
                        If If(Settings.SimpleTextFormat, "").StartsWith("{", StringComparison.InvariantCultureIgnoreCase) Then
                            str_encoding = OcpStringEncodingEnum.JsonEncode
                        End If
                    End If

                Case HttpOutputSettings.HttpRequestTypeEnum.PUT
                    str_encoding = OcpStringEncodingEnum.JsonEncode

                Case HttpOutputSettings.HttpRequestTypeEnum.GET
            End Select

            Dim sendStrings As New List(Of String)(10)

            If AzureMethods.AzureStorage.IsConnected Then
                ' The host check runs only while AzureStorage reports a connection. It is skipped
                ' only for file-based outputs whose OutputTypeReference starts with "BR".
                If Settings.BaseOutputType <> OutputTypeEnum.FileOutput OrElse Settings.OutputTypeReference = "" OrElse Not Settings.OutputTypeReference.StartsWith("BR", StringComparison.InvariantCultureIgnoreCase) Then
                    Try
                        Dim host = Settings.UriBuilder.Host
                        ' A host that IsLocalIpAddress accepts is rejected outright. Otherwise the
                        ' name is resolved, and a single resolved address that
                        ' IsPrivateNetworkAddress flags is enough to reject the update.
                        If IsLocalIpAddress(host) Then
                            Dim details = My.Resources.OCPResources.OCPCannotSendHTTPRequestToLocalMachineText
                            Throw New OCPException(My.Resources.GeneralResources.UnauthorisedText, details, details, 0)
                        Else
                            ' check to see that the URI host is NOT a local machine or network
                            Dim hostAddresses As IPAddress() = Await Dns.GetHostAddressesAsync(host)
                            If hostAddresses IsNot Nothing Then
                                For Each ipl As IPAddress In hostAddresses
                                    If IsPrivateNetworkAddress(ipl) Then
                                        Dim details = My.Resources.OCPResources.OCPCannotSendHTTPRequestToLocalNetworkText
                                        Throw New OCPException(My.Resources.GeneralResources.UnauthorisedText, details, details, 0)
                                    End If
                                Next
                            End If
                        End If
                    Catch ex As SocketException
                        ' lookup failures are ignored
                    Catch ex As OCPException
                        ' Only these rejections stop the update. DNS failures and any other errors
                        ' are swallowed so that processing continues.
                        Throw
                    Catch ex As Exception
                        ' do nothing here, we could get multiples of all the exceptions known to humanity, and none of them really should be
                        ' affecting the interpretation of our output string.
                    End Try
                End If
            End If

            ' The template is expanded against the current station, with tag values encoded as
            ' chosen above.
            Dim pvCode = OcpTagDecoder.OcpProcessString(Settings.SimpleTextFormat, Me.Station, "", lines, str_encoding)

            ' Pro mode carries on even when the result is empty, because alternate strings may
            ' still supply something to send.
            If String.IsNullOrEmpty(pvCode) AndAlso Not Settings.UpdateWhenEmpty AndAlso Not Station.IsProMode Then Return

            Dim whatToSend As String

            Dim sendAltString As Boolean = False
            ' The processed string becomes a candidate when it has visible content or when empty
            ' updates are allowed.
            If Settings.UpdateWhenEmpty OrElse Not String.IsNullOrWhiteSpace(pvCode) Then
                sendStrings.Add(pvCode)
            End If

            ' determine if the alternate strings are valid, based on operations and time.
            If Station.IsProMode Then
                If String.IsNullOrWhiteSpace(pvCode) Then
                    sendAltString = True
                Else
                    If Settings.OnlySendAlternateStringWhenEmpty Then
                        ' if we ONLY allow an update when there is no item on air, and it is not empty
                        ' then we will not update with an alternate string
                        sendAltString = False
                    Else
                        Select Case updateMode
                            Case ForceUpdateModeEnum.UpdateAndRotate, ForceUpdateModeEnum.RotateOnly
                                ' if we want to rotate the alternate strings, then we do it regardless of the PV string
                                sendAltString = True
                            Case Else
                                sendAltString = False
                        End Select
                    End If
                End If
            End If
            If sendAltString Then ' no valid on-air string, so let's check for the alternate ones
                ' if there is not a valid alt string for now, then we try the fall-back strings
                sendStrings.AddRange(GetValidAltStringsForDateTime(Settings.AlternateStrings, Now, lines))
            End If
            If sendStrings.Any Then
                Append2(DebugMode.Verbose, "Available strings: " & Join(sendStrings.ToArray, Environment.NewLine))
            End If
            ' With, say, the processed string plus two alternates, Random.Next(3) returns 0 to 2,
            ' so each of the three has an equal chance. With no candidates at all, the processed
            ' string is used as it is.
            If sendStrings.Count > 1 Then
                ' more than one valid string to send - do a random pick here
                Dim alt = _Random.Next(sendStrings.Count)
                whatToSend = sendStrings(alt)
            Else
                whatToSend = If(sendStrings.Count = 1, sendStrings(0), pvCode)
            End If

            ' AppendText is added after the pick, so it applies to whichever candidate won.
            whatToSend &= Settings.AppendText
            Append2(DebugMode.Detailed, "Chosen text: " & whatToSend)
            ' Stops when the text matches the last one and UpdateOnlyOnChange is set, or when it
            ' is blank and empty updates are off.
            If (whatToSend = Me.LastUpdateText AndAlso Settings.UpdateOnlyOnChange) OrElse
                (String.IsNullOrWhiteSpace(whatToSend) AndAlso Not Settings.UpdateWhenEmpty) Then ' if blank, we don't send anything
                Exit Function
            End If

            pvCode = whatToSend
            ct.ThrowIfCancellationRequested()
            ' breaking the string into a list at the separator
            Dim list = pvCode.Split({"####"}, StringSplitOptions.RemoveEmptyEntries).ToList()
            For Each item In list
                ' Each part is compared with the whole previous text. A part is sent on a
                ' rotate-only request, when it differs, or when UpdateOnlyOnChange is off.
                If (updateMode = ForceUpdateModeEnum.RotateOnly = True _
                    Or item <> Me.LastUpdateText = True _
                    Or Settings.UpdateOnlyOnChange = False) _
                    AndAlso Not (item = "" AndAlso Not Settings.UpdateWhenEmpty) Then

                    Await SendStringAsync(item, ct)
                End If
            Next

            ' The whole chosen text, including AppendText, is stored even when no part was sent.
            ' On the delayed path it is stored before the delayed request completes.
            Me.LastUpdateText = pvCode

        End Function

    End Class


End Namespace
