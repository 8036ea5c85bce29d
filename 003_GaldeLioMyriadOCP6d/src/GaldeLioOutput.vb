Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.Security
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6.OCP.Outputs

Public Class GaldeLioOutput
    Inherits Outputs.OcpOutputBase

    Private _UserAgent As String

    Public Sub New()
        Settings = New GaldeLioOutputSettings
        Settings.OutputTypeReference = "broadcast.radio"
        Settings.UpdateWhenEmpty = True
        Settings.Name = "broadcast.radio"
        ' Compose our User-Agent used for API calls...
        Dim a = Reflection.Assembly.GetExecutingAssembly()
        _UserAgent = IO.Path.GetFileNameWithoutExtension(a.Location).ToLower & "/" & Diagnostics.FileVersionInfo.GetVersionInfo(a.Location).FileVersion
    End Sub

    Public Overrides Sub StartupOutput()
        MyBase.StartupOutput()
    End Sub

    Public Overrides Sub ShutdownOutput()
        MyBase.ShutdownOutput()
    End Sub

    Public Overrides ReadOnly Property OutputType As MyriadDatabaseCore6.OCP.OutputTypeEnum
        Get
            Return MyriadDatabaseCore6.OCP.OutputTypeEnum.GaldeLio
        End Get
    End Property

    Public Shadows Property Settings As GaldeLioOutputSettings
        Get
            Return CType(MyBase.Settings, GaldeLioOutputSettings)
        End Get
        Set(value As GaldeLioOutputSettings)
            MyBase.Settings = value
            NotifyPropertyChanged(NameOf(Settings))
            NotifyPropertyChanged(NameOf(DestinationText))
            LastUpdateUtc = Date.MinValue
        End Set
    End Property

#Region "GaldeLio Specific Functionality"

    Private _LastGotBrStationNameUtc As Date
    Private _LastNowPlaying As New BrApiNowPlayingUpdate
    Private _LastShowInfo As New BrApiShowPresentersUpdate

    Private Function GetNewHttpRequestMessage(requestPayload As BrApiPayloadBase) As HttpRequestMessage

        ' The key is appended directly to the URL, which must therefore end where the key belongs.
        Dim m As New HttpRequestMessage(HttpMethod.Post, requestPayload.Url & Settings.APIKey)
        m.Headers.Add("User-Agent", _UserAgent)
        m.Headers.AcceptEncoding.Add(New StringWithQualityHeaderValue("gzip"))
        m.Headers.AcceptEncoding.Add(New StringWithQualityHeaderValue("deflate"))
        Dim content = requestPayload.ToJson
        m.Content = New StringContent(content)
        m.Content = New StringContent(content)
        m.Content.Headers.ContentType = New MediaTypeHeaderValue("application/json")

        Return m

    End Function

    Private Function ValidateServerCert(sender As Object, certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As Boolean
        ' Accepts a certificate only when there are no SSL policy errors at all.
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function

#End Region

#Region "Standard Output Functionality"

    Public Overrides Sub LoadFromXElement(el As XElement)
        ' Load base class settings first...
        MyBase.LoadFromXElement(el)

        Dim s = Settings
        s.BRStationName = XmlFn.ReadSettingFromXml(el, "BRStationName", "")
        s.APIKey = XmlFn.ReadSettingFromXml(el, "apiKey", "")
        ' Defaults apply when an element is missing: send delay on at 20 seconds, change-only
        ' updates on, empty updates on.
        s.UseSendDelay = XmlFn.ReadSettingFromXml(el, "useSendDelay", True)
        s.SendDelay = XmlFn.ReadSettingFromXml(el, "sendDelay", TimeSpan.FromSeconds(20))
        s.UpdateOnlyOnChange = XmlFn.ReadSettingFromXml(el, "updateOnlyOnChange", True)
        s.UpdateWhenEmpty = XmlFn.ReadSettingFromXml(el, "updateWhenEmpty", True)

        ' Split URL if it matches the pattern ending with a standard API key...
        SplitAPIKeyFromUrl()

    End Sub

    Public Overrides Function ToXElement() As XElement
        Dim el = MyBase.ToXElement()
        Dim s = Settings
        el.Add(XmlFn.ToXElementCData(s.BRStationName, "BRStationName"))
        el.Add(XmlFn.ToXElementCData(s.APIKey, "apiKey"))
        el.Add(XmlFn.ToXElement(s.UseSendDelay, "useSendDelay"))
        el.Add(XmlFn.ToXElement(s.SendDelay, "sendDelay"))
        el.Add(XmlFn.ToXElement(s.UpdateOnlyOnChange, "updateOnlyOnChange"))
        el.Add(XmlFn.ToXElement(s.UpdateWhenEmpty, "updateWhenEmpty"))
        Return el
    End Function

    ''' <summary>
    ''' 36 characters is the hyphenated GUID form (32 hex digits plus 4 hyphens).
    ''' </summary>
    Private Sub SplitAPIKeyFromUrl()
        ' Validate the current API key can be read as a GUID. If it can, we assume that is the API Key and not any
        ' other config text for the output's UI. This allows the previous functionality, where we can embed the 
        ' station type in the URL (e.g. ';publishAsApp=False') but UI code will then show the key to the user and not
        ' clutter with other Url output parameters...

        If Settings.Url Is Nothing OrElse Settings.Url.Length < 36 Then Exit Sub

        ' Try to parse the GUID from the URL...
        Dim guidString = Settings.Url.Substring(Settings.Url.Length - 36)
        Dim parsedGuid As Guid
        ' The key is stored in normalised lowercase hyphenated form, and the URL keeps everything
        ' before it, so the request builder can append the key again.
        If Guid.TryParse(guidString, parsedGuid) Then
            ' Copy last valid key into settings...
            Settings.APIKey = parsedGuid.ToString
            ' And cut the key from the end of the current url...
            Settings.Url = Settings.Url.Substring(0, Settings.Url.Length - 36)
        End If
    End Sub

    ''' <summary>
    ''' This is an Async Sub, so whoever raises the event does not wait for the station lookup to
    ''' finish.
    ''' </summary>
    Public Overrides Async Sub OnSettingsPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        If Equals(e.PropertyName, NameOf(Settings.APIKey)) Then
            ' Lookup station name and find out if we need to provide file artwork.
            If Guid.TryParse(Settings.APIKey, Nothing) Then
                Await UpdateGaldeLioStationNameAsync(Settings.APIKey)
            Else
                ' Any key that is not a GUID clears the station name instead of querying the
                ' service.
                Settings.BRStationName = Nothing
            End If
        ElseIf Equals(e.PropertyName, NameOf(Settings.BRStationName)) Then
            NotifyPropertyChanged(NameOf(DestinationText))
        End If

    End Sub

    Private Async Function UpdateGaldeLioStationNameAsync(apiKey As String) As Task

        ' Lookup the details from the API key and set the relevant class variables...
        Dim result = Await GarnoBex.ReadStationInformationAsync(apiKey)
        ' A failed lookup leaves the timestamp unchanged, so the next update retries it.
        If result?.Result Is Nothing Then
            Settings.BRStationName = ""
        Else
            ' For example, StationName "Radio One" with Webroot "abc" gives "Radio One" ( abc ),
            ' and a Nothing Webroot gives just the quoted name.
            Settings.BRStationName = String.Concat("""", result?.Result?.StationName, """", If(result?.Result?.Webroot Is Nothing, Nothing, $" ( {result.Result.Webroot} )"))
            _LastGotBrStationNameUtc = Date.UtcNow
        End If

    End Function

    Public Overrides Async Function SetShowInfoAsync(showInformation As NowPlaying.ShowInformation) As Task

        ' The station name is refreshed at most about hourly. Because the timestamp starts at
        ' Date.MinValue, the first call always looks it up.
        If _LastGotBrStationNameUtc + TimeSpan.FromHours(1) < Date.UtcNow Then
            Await UpdateGaldeLioStationNameAsync(Settings.APIKey)
        End If

        ' Empty means no title and no presenters, or no show information at all. Skipping still
        ' reports OK, so it is not shown as a failure.
        If Not Settings.UpdateWhenEmpty AndAlso String.IsNullOrWhiteSpace(showInformation?.ShowTitle) AndAlso
                Not HasItems(showInformation?.ShowPresenters) Then
            Status = MyriadDatabaseCore6.OCP.UpdateStatusEnum.OK
            Exit Function
        End If

        Dim payload As New BrApiShowPresentersUpdate
        If showInformation IsNot Nothing Then
            ' The start time is the moment of sending, not the scheduled start of the show.
            payload.StartTimeUtc = Date.UtcNow
            ' Don't round start time, it is just informational...
            payload.Reference = showInformation.Reference
            payload.ShowTitle = showInformation.ShowTitle
            payload.PresenterNames = Station.ShowPresenters.Select(Function(contact) contact.Name).ToArray
        End If

        Dim msg As String
        If Settings.UpdateOnlyOnChange Then

            ' Compare last sent update to the current source data...
            Dim sourceDataHasChanged = _LastShowInfo.Reference <> payload.Reference OrElse
                                       _LastShowInfo.ShowTitle <> payload.ShowTitle

            ' Presenters are compared in order, so a reordered list counts as a change. With no show
            ' information there are none.
            Dim currentPresenters = If(payload.PresenterNames, New String() {}).Select(Function(contact) contact).ToList
            ' ..and get the 'last' presenters list into a List...
            Dim lastPresenters As New List(Of String)
            If _LastShowInfo.PresenterNames IsNot Nothing Then
                lastPresenters.AddRange(_LastShowInfo.PresenterNames)
            End If

            If Not (sourceDataHasChanged OrElse Not currentPresenters.SequenceEqual(lastPresenters)) Then
                msg = $"Show/Presenter Update for {_LastShowInfo.Reference}: '{_LastShowInfo.ShowTitle}' has not changed"
                ___BRDebug.Append2(DebugMode.Mutation, msg)
                Status = MyriadDatabaseCore6.OCP.UpdateStatusEnum.OK
                Exit Function
            End If

        End If

        ' Remember the show info we're going to send, before delaying (update happens below)...
        _LastShowInfo = New BrApiShowPresentersUpdate() With {
            .ShowTitle = payload.ShowTitle,
            .PresenterNames = payload.PresenterNames,
            .Reference = payload.Reference}
        ' Delay applies only when enabled and longer than zero. A zero delay sends inline.
        _SendingIsDelayed = Settings.UseSendDelay AndAlso Settings.SendDelay > TimeSpan.Zero

        ' Send the update immediately or using a background task (if 'production' delay is used)...
        If _SendingIsDelayed Then
            ' This is not awaited, and it has no cancellation token, so the delay cannot be
            ' cancelled once started. A post that timed out while the output was not being
            ' cancelled is an error.
            Task.Run(Async Function()
                         Try
                             Await PostShowPresentersUpdateAsync(payload, Settings.SendDelay)
                         Catch ex As TaskCanceledException When CancellationToken.IsCancellationRequested
                         Catch ex As OperationCanceledException When CancellationToken.IsCancellationRequested
                             Status = MyriadDatabaseCore6.OCP.UpdateStatusEnum.OK
                             UpdateStatus = New MyriadDatabaseCore6.Outputs.OutputStatus(0, MyriadDatabaseCore6.My.Resources.OCPResources.ShowUpdateCancelledText, MyriadDatabaseCore6.My.Resources.OCPResources.ShowUpdateCancelledBeforeCouldCompleteText)
                         Catch ex As Exception
                             Status = MyriadDatabaseCore6.OCP.UpdateStatusEnum.Error
                             Dim innerMessage = ex.InnerException?.Message
                             UpdateStatus = New MyriadDatabaseCore6.Outputs.OutputStatus(ex.HResult, String.Format(Localisation.My.Resources.GeneralResources.FailedValueText, ex.Message), innerMessage)
                         End Try
                     End Function)
        Else
            Await PostShowPresentersUpdateAsync(payload, TimeSpan.Zero)
        End If

    End Function

    Protected Overrides Async Function DoUpdateOutputWorkAsync(updateMode As MyriadDatabaseCore6.OCP.ForceUpdateModeEnum, ct As Threading.CancellationToken) As Task

        ' Grab the current ANC item for further processing. With none (as a reset leaves the
        ' station), an empty item stands in, so that an empty update can be sent...
        Dim currentItem = If(Station.CurrentItem, New Formats.OcpLogItem)

        If _LastGotBrStationNameUtc + TimeSpan.FromHours(1) < Date.UtcNow Then
            Await UpdateGaldeLioStationNameAsync(Settings.APIKey)
        End If

        Dim li As LogItem = currentItem

        Dim msg As String
        Dim itemTitle = currentItem?.ItemTitle

        If Not Settings.UpdateWhenEmpty AndAlso String.IsNullOrWhiteSpace(itemTitle) Then
            Status = MyriadDatabaseCore6.OCP.UpdateStatusEnum.OK
            Exit Function
        End If

        If Settings.UpdateOnlyOnChange Then

            ' Compare last sent update to the current source data...
            Dim sourceDataHasChanged = _LastNowPlaying.MediaId <> currentItem.MediaId OrElse
                                       _LastNowPlaying.Title <> itemTitle

            ' SequenceEqual is order-sensitive, so the same artists in a different order count as
            ' a change.
            Dim currentArtists = currentItem.Artists.Select(Function(art) art.ArtistName).ToList
            ' ..and get the 'last' artists list into a List...
            Dim lastArtists As New List(Of String)
            If _LastNowPlaying.Artists IsNot Nothing Then
                lastArtists.AddRange(_LastNowPlaying.Artists)
            End If

            If Not (sourceDataHasChanged OrElse Not currentArtists.SequenceEqual(lastArtists)) Then
                msg = $"Update for {_LastNowPlaying.MediaId.ToInvariantString}: '{_LastNowPlaying.Title}' has not changed"
                ___BRDebug.Append2(DebugMode.Mutation, msg)
                Status = MyriadDatabaseCore6.OCP.UpdateStatusEnum.OK
                Exit Function
            End If
        End If

        ' Remember the now playing item we're going to send, before delaying (update happens below)...
        _LastNowPlaying = New BrApiNowPlayingUpdate() With {
            .Title = currentItem.ItemTitle,
            .MediaId = currentItem.MediaId,
            .StartTimeUtc = li.EstimatedStartDateTimeUtc
        }
        ' Artists stay Nothing when there are none. The comparison treats Nothing as an empty
        ' list, so items with no artists still match.
        If currentItem.Artists IsNot Nothing AndAlso
                currentItem.Artists.Any Then
            _LastNowPlaying.Artists = currentItem.Artists.Select(Function(art) art.ArtistName).ToArray
        End If

        ' Send the update immediately or using a background task (if 'production' delay is used)...
        _SendingIsDelayed = Settings.UseSendDelay AndAlso
                        Settings.SendDelay > TimeSpan.Zero
        If _SendingIsDelayed Then
            ' This is not awaited. The method returns before the post, and the outcome is reported
            ' only through Status and UpdateStatus.
            Task.Run(Async Function()
                         Try
                             ' The token reaches the delay, so a cancellation during the wait ends
                             ' in the cancellation handlers rather than the error one. A request
                             ' that timed out was not cancelled by the token, and is an error.
                             Await PostNowPlayingUpdateAsync(currentItem, Settings.SendDelay, ct)
                         Catch ex As TaskCanceledException When ct.IsCancellationRequested
                         Catch ex As OperationCanceledException When ct.IsCancellationRequested
                             Status = MyriadDatabaseCore6.OCP.UpdateStatusEnum.OK
                             UpdateStatus = New MyriadDatabaseCore6.Outputs.OutputStatus(0, MyriadDatabaseCore6.My.Resources.OCPResources.UpdateCancelledText, MyriadDatabaseCore6.My.Resources.OCPResources.UpdateCancelledBeforeItCouldCompleteText)
                         Catch ex As Exception
                             Status = MyriadDatabaseCore6.OCP.UpdateStatusEnum.Error
                             Dim innerMessage = ex.InnerException?.Message
                             ___BRDebug.AppendException2(ex)
                             UpdateStatus = New MyriadDatabaseCore6.Outputs.OutputStatus(ex.HResult, String.Format(Localisation.My.Resources.GeneralResources.FailedValueText, ex.Message), innerMessage)
                         End Try
                     End Function)
        Else
            Await PostNowPlayingUpdateAsync(currentItem, TimeSpan.Zero, ct)
        End If

    End Function

    Private Async Function PostShowPresentersUpdateAsync(payload As BrApiShowPresentersUpdate, delay As TimeSpan) As Task

        If delay > TimeSpan.Zero Then
            Await Task.Delay(delay)
        End If

        Dim request = GetNewHttpRequestMessage(payload)

        Try

            Dim response = Await SendHttpRequestAsync(request, Nothing)
            Try
                Await BrApiCommon.ThrowOnApiErrorAsync(response)

            Finally
                response?.Dispose()
            End Try

        Catch ex As Exception
            ' Clearing the remembered show info means the next update is not suppressed as unchanged
            ' after a failed send.
            _LastShowInfo = New BrApiShowPresentersUpdate
            Throw
        Finally
            request?.Dispose()
        End Try

    End Function

    Private Async Function PostNowPlayingUpdateAsync(currentItem As Formats.OcpLogItem, delay As TimeSpan, ct As Threading.CancellationToken) As Task

        Dim mi = currentItem?.MediaItem
        ' With no media item, nothing is sent at all, not even an empty update, and Status is left
        ' as it was.
        If mi Is Nothing Then Exit Function

        Dim imageHasher As ImageFileHasher = Nothing

        Try
            If delay > TimeSpan.Zero Then
                Await Task.Delay(delay, ct)
            End If
            ' With UpdateWhenEmpty on, an item with no positive media id posts an empty payload
            ' instead of item details.
            If currentItem Is Nothing OrElse (currentItem.MediaId <= 0 AndAlso Settings.UpdateWhenEmpty) Then
                Await PostEmptyUpdateAsync(ct)
            Else
                ' Find image ready to copy...
                Dim mediaImage As MyriadMediaEngineCore6.MediaImage = Nothing
                If Settings.UploadImages Then
                    ' Picks the first image whose file has a length above zero, so missing or
                    ' empty files are skipped.
                    mediaImage = DirectCast(mi, MyriadMediaEngineCore6.MediaItem).ImageLocations.FirstOrDefault(Function(f)
                                                                      Return GetFileLength(f.Location) > 0
                                                                  End Function)
                    If mediaImage IsNot Nothing Then
                        imageHasher = New ImageFileHasher(mediaImage, 1024)
                    End If
                End If
                Await PostUpdateAsync(currentItem, mediaImage, imageHasher, ct)
            End If
            LastUpdateText = currentItem.ItemTitle
            Status = MyriadDatabaseCore6.OCP.UpdateStatusEnum.OK

        Catch ex As Exception
            ' Clearing the remembered item means the next update is not suppressed as unchanged
            ' after a failed send.
            _LastNowPlaying = New BrApiNowPlayingUpdate()
            Throw
        Finally
            ' Runs on success, failure and cancellation, so the delayed flag never stays set.
            _SendingIsDelayed = False
            imageHasher?.Dispose()
        End Try

    End Function

    Private Async Function PostEmptyUpdateAsync(ct As Threading.CancellationToken) As Task
        Dim payload As New BrApiNowPlayingUpdate()
        Dim request = GetNewHttpRequestMessage(payload)
        Try
            Dim response = Await SendHttpRequestAsync(request, ct)
            Try
                Await BrApiCommon.ThrowOnApiErrorAsync(response)
            Finally
                response?.Dispose()
            End Try
        Finally
            request?.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sends up to three posts. With a ready hash, the first post carries the hash, and image data
    ''' follows only if the service asks. Without one, the second post carries a freshly made hash
    ''' and a third carries the image if the service asks.
    ''' </summary>
    Private Async Function PostUpdateAsync(currentItem As Formats.OcpLogItem,
                                           mediaImage As MyriadMediaEngineCore6.MediaImage,
                                           hasher As ImageFileHasher,
                                           ct As Threading.CancellationToken) As Task

        Dim payload = New BrApiNowPlayingUpdate()
        Dim hasImage = mediaImage IsNot Nothing
        ' Attempt to get a valid file hash ready for sending...
        Dim fileHash As ImageFileHasher.FileHash = Nothing
        ' DisplayAs takes priority over the item title. Chevron removal is applied to whichever
        ' title is chosen.
        If currentItem.MediaItem?.HasDisplayAs = True Then
            payload.Title = currentItem.MediaItem.DisplayAs
        Else
            payload.Title = currentItem.ItemTitle
        End If
        If Station.Settings.RemoveArtistTitleChevrons Then
            payload.Title = MyriadMediaEngineCore6.MediaEngineCoreMethods.RemoveTextInChevrons(payload.Title)
        End If

        ' DisplayBy replaces the whole artist list with a single entry.
        If currentItem.MediaItem?.HasDisplayBy = True Then
            Dim displayBy = currentItem.MediaItem.DisplayBy
            If Station.Settings.RemoveArtistTitleChevrons Then
                displayBy = MyriadMediaEngineCore6.MediaEngineCoreMethods.RemoveTextInChevrons(displayBy)
            End If
            payload.Artists = {displayBy}
        ElseIf currentItem.Artists?.Any Then
            If Station.Settings.RemoveArtistTitleChevrons Then
                payload.Artists = currentItem.Artists.Select(Function(art)
                                                                 Return MyriadMediaEngineCore6.MediaEngineCoreMethods.RemoveTextInChevrons(art.ArtistName)
                                                             End Function).ToArray
            Else
                payload.Artists = currentItem.Artists.Select(Function(art)
                                                                 Return art.ArtistName
                                                             End Function).ToArray
            End If
        End If

        payload.MediaId = currentItem.MediaId
        If currentItem.MediaItem.GetBaseLastModifiedDateTime().HasValue Then
            ' The last-modified time is sent in UTC and rounded up to a whole second.
            payload.MediaLastModified = CDate(XmlConvert.ToString(currentItem.MediaItem.GetBaseLastModifiedDateTime().Value.ToUniversalTime.RoundUpToSecond, XmlDateTimeSerializationMode.Utc))
        End If
        payload.TypeId = currentItem.MediaItem.ItemType
        payload.StartTimeUtc = currentItem.GetBaseEstimatedStartDateTimeUtc.RoundUpToSecond
        ' Duration is in seconds as a Single, rounded up to the millisecond first, for example
        ' 183.4567 s gives 183.457.
        payload.Duration = CType(currentItem.MediaItem.MediaLength.Length.RoundUpToMillisecond.TotalSeconds, Single)

        ' Set up the optional image hash ready to send...
        Dim fileHashAlreadySentOk As Boolean
        Dim secondImageRequired As Boolean
        If hasImage Then
            hasher.MediaId = currentItem.MediaId
            hasher.MediaItemLastModifiedDateTime = currentItem.MediaItem.GetBaseLastModifiedDateTime
            hasher.SourceFile = mediaImage.Location
            ' The hash is kept in a Thumbs folder beside the media file, named from the media item
            ' title with an .imghash extension.
            hasher.HashFile = IO.Path.Combine(IO.Path.GetDirectoryName(currentItem.MediaItem.MediaLocation),
                                                                       "Thumbs",
                                                                       MyriadMedia.GetMediaItemFileTitle(currentItem.MediaId) & ".imghash")
            ' False here means the hash is not forced to be generated. A Nothing result sends no
            ' image fields in the first post.
            fileHash = Await hasher.GetFileHashAsync(False)
            If fileHash IsNot Nothing Then
                payload.ImageFilename = IO.Path.GetFileName(mediaImage.Location)
                ' Add the File hash (image confirmation hash)...
                payload.ImageHash = fileHash.HashGuid.ToString()
                ' Presume we already have the image at the API end if we have the file hash...
                fileHashAlreadySentOk = True
            End If
        End If

        ' Create the first payload request...
        Dim request = GetNewHttpRequestMessage(payload)

        Try

            Dim response = Await SendHttpRequestAsync(request, ct)
            Try
                ' ...and send...
                Await BrApiCommon.ThrowOnApiErrorAsync(response)
                ' ...see if the 'x-artwork-upload-required' value is present...
                If fileHashAlreadySentOk AndAlso response.StatusCode = 201 Then

                    Dim artworkHeader = response.Headers.FirstOrDefault(Function(kvp As KeyValuePair(Of String, IEnumerable(Of String)))
                                                                            Return kvp.Key = "x-artwork-upload-required"
                                                                        End Function)
                    If artworkHeader.Value IsNot Nothing AndAlso artworkHeader.Value.Any Then
                        Boolean.TryParse(artworkHeader.Value.FirstOrDefault, secondImageRequired)
                    End If

                End If
            Finally
                response?.Dispose()
            End Try
        Finally
            request?.Dispose()
        End Try

        ' Stop when there is no image, or when the hash went first and the service did not ask for
        ' artwork.
        If Not hasImage OrElse (fileHashAlreadySentOk AndAlso Not secondImageRequired) Then
            Exit Function
        End If
        ct.ThrowIfCancellationRequested()

        ' A hash was already sent, so this post adds the image data. Otherwise it sends a newly
        ' generated hash, and the service's reply decides whether a third post is needed.
        If fileHashAlreadySentOk Then
            ' Add the image...
            payload.ImageDataBase64 = Convert.ToBase64String(hasher.GetImageByteArray())
        Else
            ' Add the File hash (image confirmation hash)...
            payload.ImageFilename = IO.Path.GetFileName(mediaImage.Location)
            ' Generate File hash and add to payload...
            fileHash = Await hasher.GetFileHashAsync(True)
            payload.ImageHash = fileHash.HashGuid.ToString()
        End If

        ' Reset so the flag read from the first response cannot trigger the third post.
        secondImageRequired = False

        ' Create the second payload request...
        Dim request2 = GetNewHttpRequestMessage(payload)

        Try

            Dim response2 = Await SendHttpRequestAsync(request2, ct)
            Try

                Await BrApiCommon.ThrowOnApiErrorAsync(response2)
                ' Only the hash-only second post can lead to an upload request. When the first
                ' post had the hash, this post already carried the image.
                If Not fileHashAlreadySentOk AndAlso response2.StatusCode = 201 Then
                    Dim artworkHeader = response2.Headers.FirstOrDefault(Function(kvp As KeyValuePair(Of String, IEnumerable(Of String)))
                                                                             Return kvp.Key = "x-artwork-upload-required"
                                                                         End Function)
                    If artworkHeader.Value IsNot Nothing AndAlso artworkHeader.Value.Any Then
                        Boolean.TryParse(artworkHeader.Value.FirstOrDefault, secondImageRequired)
                    End If
                End If

            Finally
                response2?.Dispose()
            End Try
        Finally
            request2?.Dispose()
        End Try

        ' Send the image if the API still asks for it...
        If Not secondImageRequired Then
            Exit Function
        End If
        ct.ThrowIfCancellationRequested()
        payload.ImageDataBase64 = Convert.ToBase64String(hasher.GetImageByteArray())

        Dim request3 = GetNewHttpRequestMessage(payload)

        Try
            ' Asks that the connection not be reused after the request carrying the image data.
            request3.Headers.Connection.Add("close")
            Dim response3 = Await SendHttpRequestAsync(request3, ct)
            Try
                Await BrApiCommon.ThrowOnApiErrorAsync(response3)
            Finally
                response3?.Dispose()
            End Try
        Finally
            request3?.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Wraps <see cref="HttpController.SendAsync"/> </summary>
    Private Async Function SendHttpRequestAsync(request As HttpRequestMessage, ct As Threading.CancellationToken) As Task(Of HttpResponseMessage)

        ' This sets the process-wide callback on every send, so any certificate with a policy
        ' error is rejected for all ServicePointManager connections, not just these.
        ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCert
        ' ResponseHeadersRead returns once headers arrive. Callers own the response and dispose
        ' it.
        Return Await HttpController.Instance.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, ct)

    End Function

#End Region

End Class
