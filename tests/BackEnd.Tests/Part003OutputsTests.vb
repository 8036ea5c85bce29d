Imports System.IO
Imports System.Net
Imports System.Threading
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadDatabaseCore6.OCP.Outputs
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadOCP6d.Formats
Imports GaldeLio.MyriadOCP6d.OCP
Imports GaldeLio.MyriadOCP6d.Outputs
Imports Xunit

''' <summary>
''' Part 003, the now-playing outputs daemon: a station holding the item the playout sent, its tag
''' language turning templates into text, and the File and HTTP outputs sending that text out.
''' </summary>
Public Class Part003OutputsTests

    ''' <summary>
    ''' A station (standard licence) set up as the station loader sets it up (station info, OCP
    ''' settings), whose current item is the song given, as the playout's SetNowPlaying leaves it.
    ''' </summary>
    Friend Shared Function StationPlaying(title As String, artist As String, Optional itemType As MyriadItemTypes = MyriadItemTypes.Song, Optional proMode As Boolean = False) As OCPStation
        ' The station id 1 matches the StationId set in both StationInfo and Settings. proMode is
        ' passed straight through; the broadcast radio, DAB and Arqiva tests ask for True.
        Dim station As New OCPStation(Nothing, 1, proMode) With {
            .StationInfo = New StationInfo With {.StationId = 1, .StationName = "Test FM"},
            .Settings = New OCPStationSettings With {.StationId = 1, .StationReference = "StationId1"}}
        ' ItemType and EffectiveItemType both take the caller's type, so a tag condition on the
        ' item type sees it, for example Link in TagConditionsChooseTheTextByItemType. The single
        ' ArtistInfo makes the artist-names tag expand to exactly one name.
        Dim played As New LogItem With {.Reference = 11, .MediaId = 501, .ItemTitle = title, .ItemType = itemType, .EffectiveItemType = itemType,
                                        .Artists = New List(Of ArtistInfo) From {New ArtistInfo With {.ArtistId = 9, .ArtistName = artist}}}
        ' SetNowPlaying takes a list; here it holds one wrapped LogItem. That item is what every
        ' tag expansion and output in these tests reads as the current item.
        station.SetNowPlaying(New List(Of OcpLogItem) From {New OcpLogItem(played)})
        Return station
    End Function

    <Fact>
    Public Sub TagLanguageWritesTheCurrentItem()
        Dim station = StationPlaying("Blue Monday", "New Order")

        ' Only the two tags are replaced; the literal text around them ("Now: " and " by ") must
        ' come through unchanged.
        Dim text = OcpTagDecoder.OcpProcessString("Now: <OCP_NOW_ITEMTITLE> by <OCP_NOW_ARTISTNAMES>", station)

        Assert.Equal("Now: Blue Monday by New Order", text)
    End Sub

    ''' <summary>
    ''' Runs a File output of the template once, into a new folder, for a station playing Heroes by David Bowie;
    ''' prepare is given the destination file's path first. Answers the output and that path.
    ''' </summary>
    Private Function RunFileOutput(templateText As String, Optional prepare As Action(Of String) = Nothing) As (Output As FileFtpOutput, Destination As String)
        ' A GUID-named folder per call keeps repeated or parallel runs from seeing each other's
        ' template, destination or leftover .old file.
        Dim folder = Path.Combine(Path.GetTempPath(), "part003-file-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Dim template = Path.Combine(folder, "template.txt")
        Dim destination = Path.Combine(folder, "nowplaying.txt")
        File.WriteAllText(template, templateText)
        ' prepare runs after the template exists but before the output is built, so a test can
        ' plant files at the destination that the run must then cope with.
        prepare?.Invoke(destination)

        Dim output As New FileFtpOutput()
        output.Settings.Files.Add(New FileFtpFileSettings With {.SourceFile = template, .DestinationFile = destination})
        Dim station = StationPlaying("Heroes", "David Bowie")
        output.Station = station
        ' The output needs both its Station property and registration through AddOutput; the HTTP
        ' and broadcast radio helpers follow the same order.
        station.AddOutput(output)

        ' Wait with a timeout returns False instead of throwing, and that result is ignored. A
        ' hung update therefore shows up only in the caller's assertions on the destination file.
        output.UpdateOutputAsync(ForceUpdateModeEnum.FullUpdateNow).Wait(TimeSpan.FromSeconds(20))
        Return (output, destination)
    End Function

    <Fact>
    Public Sub FileOutputWritesTheTemplateWithTheItemsText()
        Dim run = RunFileOutput("<OCP_NOW_ITEMTITLE> - <OCP_NOW_ARTISTNAMES>")

        ' The output's UpdateStatus title is the failure message, so a missing file reports the
        ' output's own status. If no status was set, the message is empty.
        Assert.True(File.Exists(run.Destination), run.Output.UpdateStatus?.Title)
        ' Trim lets the assertion accept a trailing newline or spaces written around the expanded
        ' template.
        Assert.Equal("Heroes - David Bowie", File.ReadAllText(run.Destination).Trim())
    End Sub

    <Fact>
    Public Sub FileOutputReplacesTheTextThoughAnInterruptedRunLeftAnOldCopy()
        ' The destination holds an older title and a sibling ".old" file holds another. The test
        ' only checks that the destination ends up holding the current title.
        Dim run = RunFileOutput("<OCP_NOW_ITEMTITLE>", Sub(destination)
                                                            File.WriteAllText(destination, "Ashes to Ashes")
                                                            File.WriteAllText(destination & ".old", "Space Oddity") ' as a run stopped between its renames leaves it
                                                        End Sub)

        Assert.Equal("Heroes", File.ReadAllText(run.Destination).Trim())
    End Sub

    <Fact>
    Public Sub HttpOutputSendsTheItemToTheServer()
        ' The format is appended to the Url "/np", giving /np?t=…&a=…. The space in the artist is
        ' encoded on the wire, which is why the assertion decodes first.
        Dim received = SendThroughHttpOutput("Teardrop", "Massive Attack", Sub(settings) settings.SimpleTextFormat = "?t=<OCP_NOW_ITEMTITLE>&a=<OCP_NOW_ARTISTNAMES>")

        Assert.Equal("/np?t=Teardrop&a=Massive Attack", WebUtility.UrlDecode(received.PathAndQuery))
    End Sub

    <Fact>
    Public Sub HttpOutputPostsATitleWithAQuoteAsValidJson()
        ' The title carries two double quotes. With POST the expanded format becomes the body, and
        ' JObject.Parse fails unless those quotes were escaped.
        Dim received = SendThroughHttpOutput("Say ""Hi""", "Ghost", Sub(settings)
                                                                      settings.Method = HttpOutputSettings.HttpRequestTypeEnum.POST
                                                                      settings.SimpleTextFormat = "{""title"":""<OCP_NOW_ITEMTITLE>""}"
                                                                  End Sub)

        Assert.Equal("Say ""Hi""", Newtonsoft.Json.Linq.JObject.Parse(received.Body).Value(Of String)("title"))
    End Sub

    ''' <summary>The one request an HTTP output (to /np on a server on 127.0.0.1, set up as given) sends for the station playing the song.</summary>
    Private Shared Function SendThroughHttpOutput(title As String, artist As String, configure As Action(Of HttpOutputSettings)) As (PathAndQuery As String, Body As String)
        Dim port = FreePort()
        ' This stays a tuple of two Nothings if the server never handles a request; the assertion
        ' after serve.Wait guards against returning that.
        Dim received As (PathAndQuery As String, Body As String) = Nothing
        Using listener As New HttpListener()
            listener.Prefixes.Add($"http://127.0.0.1:{port}/")
            listener.Start()
            ' The task serves exactly one request: GetContext blocks until it arrives, then the
            ' path with its query and the whole body are recorded, and the request is answered
            ' 200. Reading received only after serve.Wait succeeds ensures the assignment has
            ' happened.
            Dim serve = Task.Run(Sub()
                                     Dim context = listener.GetContext()
                                     Using reader As New StreamReader(context.Request.InputStream)
                                         received = (context.Request.Url.PathAndQuery, reader.ReadToEnd())
                                     End Using
                                     context.Response.StatusCode = 200
                                     context.Response.Close()
                                 End Sub)

            Dim output As New HttpOutput()
            output.Settings.Host = "127.0.0.1"
            output.Settings.Port = port
            output.Settings.Url = "/np"
            ' configure runs after host, port and url are set, so a test can override any of them
            ' as well as Method or SimpleTextFormat.
            configure(output.Settings)
            Dim station = StationPlaying(title, artist)
            output.Station = station
            station.AddOutput(output)

            output.UpdateOutputAsync(ForceUpdateModeEnum.FullUpdateNow).Wait(TimeSpan.FromSeconds(20))
            ' This waits on the server task, not the output. If no request came, GetContext stays
            ' blocked until the listener is disposed at End Using.
            Assert.True(serve.Wait(TimeSpan.FromSeconds(10)), "no request reached the server")
        End Using
        Return received
    End Function

    <Fact>
    Public Sub TheBroadcastRadioOutputSendsAShowThatHasNotChangedOnlyOnce()
        ' ServeBroadcastRadio repoints the shared ApiServerBaseUrl, so the old value is kept here
        ' and restored in Finally for the tests that follow.
        Dim baseUrl = BroadcastDotRadio.ApiServerBaseUrl
        Dim station = StationPlaying("Heroes", "David Bowie", proMode:=True)
        Using listener As New HttpListener()
            Dim requests = ServeBroadcastRadio(listener)
            Try
                ' The send delay is off so posts go out at once. The other two switches are the
                ' ones this test exercises.
                Dim output = StartBroadcastRadioOutput(station, Sub(settings)
                                                                    settings.UseSendDelay = False
                                                                    settings.UpdateOnlyOnChange = True
                                                                    settings.UpdateWhenEmpty = False
                                                                End Sub)
                station.Initialise(Path.Combine(Path.GetTempPath(), "Part003Logs")) ' as the engine runs it

                ' With change-only updates on, the same show sent twice reaches the server once.
                For Each pass In {1, 2}
                    station.SetShowInfoAsync(New NowPlaying.ShowInformation With {.Reference = 7, .ShowTitle = "Breakfast"}).Wait(TimeSpan.FromSeconds(20))
                Next
                ' With empty updates off, a show cleared to none is not sent at all.
                station.SetShowInfoAsync(Nothing).Wait(TimeSpan.FromSeconds(20))

                ' Filtering on the show path keeps song posts from the startup out of the count.
                ' Two identical shows plus a cleared show with empty updates off must give exactly
                ' 1.
                Assert.Equal(1, requests.Where(Function(r) r.Path.StartsWith("/api/show/new/")).Count)

                ' With them on, it is sent, as a show with no reference.
                output.Settings.UpdateWhenEmpty = True
                station.SetShowInfoAsync(Nothing).Wait(TimeSpan.FromSeconds(20))
                Dim shows = requests.Where(Function(r) r.Path.StartsWith("/api/show/new/")).ToList
                Assert.Equal(2, shows.Count)
                ' shows(1) is the post for the cleared show. Its "reference" must be present as
                ' JSON null; a missing key would make the indexer return Nothing and .Type would
                ' throw.
                Assert.Equal(Newtonsoft.Json.Linq.JTokenType.Null, Newtonsoft.Json.Linq.JObject.Parse(shows(1).Body)("reference").Type)
            Finally
                ' The initialised station is shut down before the listener is disposed at End
                ' Using.
                station.Shutdown()
                BroadcastDotRadio.ApiServerBaseUrl = baseUrl
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TheBroadcastRadioOutputSendsAnEmptyUpdateOnceTheStationIsReset()
        Dim baseUrl = BroadcastDotRadio.ApiServerBaseUrl
        Dim station = StationPlaying("Heroes", "David Bowie", proMode:=True)
        Using listener As New HttpListener()
            Dim requests = ServeBroadcastRadio(listener)
            Try
                Dim output = StartBroadcastRadioOutput(station, Sub(settings) settings.UseSendDelay = False)
                ' The first forced update posts the playing item, giving the first song post with
                ' title "Heroes".
                output.UpdateOutputAsync(ForceUpdateModeEnum.FullUpdateNow).Wait(TimeSpan.FromSeconds(20))

                station.ResetAsync().Wait(TimeSpan.FromSeconds(20)) ' the station has no current item now
                ' After the reset, a second forced update must still post, and the output must
                ' stay Good.
                output.UpdateOutputAsync(ForceUpdateModeEnum.FullUpdateNow).Wait(TimeSpan.FromSeconds(20))

                Assert.Equal(UpdateStatusEnum.Good, output.Status)
                Dim songs = requests.Where(Function(r) r.Path.StartsWith("/api/song/new/")).Select(Function(r) Newtonsoft.Json.Linq.JObject.Parse(r.Body)).ToList
                ' Exactly two song posts are expected, in order: the item's title, then an empty
                ' title for the reset station.
                Assert.Equal({"Heroes", ""}, songs.Select(Function(song) song.Value(Of String)("title")))
                ' JObject's indexer returns Nothing only for an absent key (a JSON null gives a
                ' JValue), so this requires the empty update to leave media_id out entirely.
                Assert.Null(songs(1)("media_id"))
            Finally
                BroadcastDotRadio.ApiServerBaseUrl = baseUrl
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TheBroadcastRadioOutputReportsASendThatTimedOutAsAFailure()
        ' The program's shared HTTP client takes a timeout only before its first request, so this runs in a domain of its own.
        Dim domain = AppDomain.CreateDomain("part003-slow-" & Guid.NewGuid.ToString("N"), Nothing, New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory})
        Try
            ' The host inherits MarshalByRefObject, so this returns a proxy. Each call runs inside
            ' the new domain, with its 1-second client timeout, and only a Boolean crosses back.
            Dim host = DirectCast(domain.CreateInstanceAndUnwrap(GetType(Part003SlowServiceHost).Assembly.FullName, GetType(Part003SlowServiceHost).FullName), Part003SlowServiceHost)

            ' The three cases share that one domain and its timeout. Each call builds its own
            ' listener, station and output.
            Assert.True(host.ReportsAFailureOnceAPostTimesOut(show:=False, delayed:=True), "a delayed now-playing post that timed out was not reported")
            Assert.True(host.ReportsAFailureOnceAPostTimesOut(show:=True, delayed:=True), "a delayed show post that timed out was not reported")
            Assert.True(host.ReportsAFailureOnceAPostTimesOut(show:=False, delayed:=False), "a now-playing post that timed out was not reported")
        Finally
            ' Unloading the domain also discards its HTTP client and any threads still blocked on
            ' listeners there.
            AppDomain.Unload(domain)
        End Try
    End Sub

    ''' <summary>A broadcast radio output, set up as given, added to the station and started.</summary>
    Friend Shared Function StartBroadcastRadioOutput(station As OCPStation, configure As Action(Of GaldeLioOutputSettings)) As GaldeLio.MyriadOCP6d.GaldeLioOutput
        Dim output As New GaldeLio.MyriadOCP6d.GaldeLioOutput() With {.Station = station}
        configure(output.Settings)
        station.AddOutput(output)
        ' StartupOutput is called only after the output is configured and added to the station.
        output.StartupOutput()
        Return output
    End Function

    ''' <summary>
    ''' Serves the broadcast radio service on 127.0.0.1 with the listener, at a free port that BroadcastDotRadio is pointed at:
    ''' each request's path and body is queued, and the request answered with 200, unless its path starts with keepWaiting.
    ''' </summary>
    Friend Shared Function ServeBroadcastRadio(listener As HttpListener, Optional keepWaiting As String = Nothing) As Concurrent.ConcurrentQueue(Of (Path As String, Body As String))
        Dim port = FreePort()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        ' From here on, the broadcast radio client in this domain targets this listener. Callers
        ' save and restore the old URL themselves.
        BroadcastDotRadio.ApiServerBaseUrl = $"http://127.0.0.1:{port}"
        Dim requests As New Concurrent.ConcurrentQueue(Of (Path As String, Body As String))
        ' The loop has no exit of its own; it ends only when GetContext throws once the caller's
        ' listener is disposed.
        Task.Run(Sub()
                     Do
                         Dim context = listener.GetContext()
                         Using reader As New StreamReader(context.Request.InputStream)
                             ' AbsolutePath drops any query string, so the callers can match
                             ' requests by path prefix alone.
                             requests.Enqueue((context.Request.Url.AbsolutePath, reader.ReadToEnd()))
                         End Using
                         ' A closed response with no status set goes back as 200. A path matching
                         ' keepWaiting is never answered, so the client waits until its own
                         ' timeout; this is how the slow-service host makes a post time out.
                         If keepWaiting Is Nothing OrElse Not context.Request.Url.AbsolutePath.StartsWith(keepWaiting) Then context.Response.Close()
                     Loop
                 End Sub)
        Return requests
    End Function

    <Fact>
    Public Sub TagConditionsChooseTheTextByItemType()
        ' The two bracketed sections have opposite conditions on the item type, so exactly one
        ' appears. A Song gives "title by artists"; any other type, such as Link, gives the title
        ' alone.
        Const template As String = "[(<OCP_NOW_ITEMTYPE>=Song)<OCP_NOW_ITEMTITLE> by <OCP_NOW_ARTISTNAMES>][(<OCP_NOW_ITEMTYPE>!=Song)<OCP_NOW_ITEMTITLE>]"

        Assert.Equal("Hallo Spaceboy by David Bowie", OcpTagDecoder.OcpProcessString(template, StationPlaying("Hallo Spaceboy", "David Bowie")))
        Assert.Equal("Station ident", OcpTagDecoder.OcpProcessString(template, StationPlaying("Station ident", "Voice", MyriadItemTypes.Link)))
    End Sub

    <Fact>
    Public Sub AStationTakesOneOutputOfATypeButSeveralBroadcastRadioDabOutputs()
        ' In both modes, a second HttpOutput on one station must throw. ThrowsAny accepts any
        ' exception type, and Outputs must still hold only the first output.
        For Each proMode In {False, True}
            Dim station = StationPlaying("Heroes", "David Bowie", proMode:=proMode)
            station.AddOutput(New HttpOutput() With {.Station = station})
            Assert.ThrowsAny(Of Exception)(Sub() station.AddOutput(New HttpOutput() With {.Station = station}))
            Assert.Single(station.Outputs)
        Next

        Dim proStation = StationPlaying("Heroes", "David Bowie", proMode:=True)
        ' The two DAB outputs differ only in OutputTypeReference, written in different letter
        ' cases. Both must be accepted, leaving a count of 2.
        For Each reference In {"BR-DAB-1", "br-dab-2"}
            Dim dab As New DABOutput() With {.Station = proStation}
            dab.Settings.BaseOutputType = OutputTypeEnum.DAB
            dab.Settings.OutputTypeReference = reference
            proStation.AddOutput(dab)
        Next
        Assert.Equal(2, proStation.Outputs.Count)
    End Sub

    <Fact>
    Public Sub TheArqivaDabOutputWithoutSendingCodeReportsThatNothingWasSent()
        Dim station = StationPlaying("Heroes", "David Bowie", proMode:=True)
        Dim output As New ArqivaDABOutput() With {.Station = station}
        station.AddOutput(output)

        ' The output is added with default settings and no further setup, and the forced update
        ' must end in Failed rather than Good.
        output.UpdateOutputAsync(ForceUpdateModeEnum.FullUpdateNow).Wait(TimeSpan.FromSeconds(20))

        Assert.Equal(UpdateStatusEnum.Failed, output.Status)
    End Sub

    <Fact>
    Public Sub AFacebookPostNamesThePageInTheStationsStatus()
        Dim station = StationPlaying("Heroes", "David Bowie")
        station.Settings.FacebookPage = New SocialMedia.FacebookPageDescriptor With {.PageId = 42, .PageName = "Test FM page"}
        ' Forcing the outputs first lets the station take in the playing item before the post
        ' expands its template.
        station.UpdateOutputsAsync(ForceUpdateModeEnum.Force).Wait() ' as the hub does once the playout sent the item

        ' Result blocks until the post completes; if it returns False, FacebookStatus becomes the
        ' failure message.
        Assert.True(station.DoSocialPostAsync("facebook", "Now: <OCP_NOW_ITEMTITLE>", True).Result, station.FacebookStatus)

        ' Only the end of the status is fixed: a closing parenthesis, the page name, then the
        ' expanded message. Whatever comes before is not checked.
        Assert.EndsWith(") Test FM page Now: Heroes", station.FacebookStatus)
    End Sub

    <Fact>
    Public Sub ASocialMessageKeepsAnEmptyTagAsWritten()
        Dim station = StationPlaying("Heroes", "David Bowie")

        ' Running this on a task turns a hang while reading the message's tags into a 10-second
        ' failure instead of a stuck test run; "<>" carries no tag name.
        Dim text = Task.Run(Function() station.GetSocialMediaText("Heroes <> David Bowie"))

        Assert.True(text.Wait(TimeSpan.FromSeconds(10)), "the message's tags were never all read")
        Assert.Equal("Heroes <> David Bowie", text.Result)
    End Sub

    <Fact>
    Public Sub SwitchingTheStationOffReachesTheStationAndMarksItForAnUpdateCheck()
        Dim station = StationPlaying("Heroes", "David Bowie")
        Dim changed As New List(Of String)
        AddHandler station.SettingsPropertyChanged, Sub(sender, e) changed.Add(e.PropertyName)
        ' Taking the time before the change means LastUpdateReceivedUtc >= before shows it was set
        ' by the change or after it.
        Dim before = Date.UtcNow

        station.Settings.IsEnabled = False

        Assert.Contains(NameOf(OCPStationSettings.IsEnabled), changed)
        Assert.True(station.LastUpdateReceivedUtc >= before, "the station's update time was not reset")
    End Sub

End Class

''' <summary>A running station's broadcast radio output, whose service leaves a post unanswered, with the program's shared HTTP client timing out after a second.</summary>
Public Class Part003SlowServiceHost
    Inherits MarshalByRefObject

    Public Sub New()
        ' This runs inside the new domain, so the 1-second timeout touches only that domain's
        ' HttpController.Instance, and it is set before any request there.
        GaldeLio.Common6.HttpController.Instance.Timeout = TimeSpan.FromSeconds(1)
    End Sub

    ''' <summary>Whether the output's status turns to Error or Failed within ten seconds once its now-playing post, or else show post, is left unanswered.</summary>
    Public Function ReportsAFailureOnceAPostTimesOut(show As Boolean, delayed As Boolean) As Boolean
        Using listener As New HttpListener()
            ' Only the kind of post under test is left unanswered; the other kind is still
            ' answered 200.
            Part003OutputsTests.ServeBroadcastRadio(listener, keepWaiting:=If(show, "/api/show/new/", "/api/song/new/"))
            Dim station = Part003OutputsTests.StationPlaying("Heroes", "David Bowie", proMode:=True)
            Dim output = Part003OutputsTests.StartBroadcastRadioOutput(station, Sub(settings)
                                                                                    settings.UseSendDelay = delayed
                                                                                    ' The 10 ms delay matters only when delayed is True,
                                                                                    ' since UseSendDelay gates it.
                                                                                    settings.SendDelay = TimeSpan.FromMilliseconds(10)
                                                                                End Sub)
            station.Initialise(Path.Combine(Path.GetTempPath(), "Part003Logs")) ' as the engine runs it
            Try
                ' A show post is triggered through the station's show info; a now-playing post
                ' through a forced update of the output.
                If show Then
                    station.SetShowInfoAsync(New NowPlaying.ShowInformation With {.Reference = 7, .ShowTitle = "Breakfast"}).Wait(TimeSpan.FromSeconds(20))
                Else
                    output.UpdateOutputAsync(ForceUpdateModeEnum.FullUpdateNow).Wait(TimeSpan.FromSeconds(20))
                End If
                ' SpinUntil polls until Status is Error or Failed and returns False after 10
                ' seconds, leaving room beyond the 1-second client timeout.
                Return SpinWait.SpinUntil(Function() output.Status = UpdateStatusEnum.Error OrElse output.Status = UpdateStatusEnum.Failed, TimeSpan.FromSeconds(10))
            Finally
                ' Shutdown runs even when the wait fails, before the listener is disposed.
                station.Shutdown()
            End Try
        End Using
    End Function

End Class
