Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayout6d.Commands
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' Part 001, the playout engine daemon: its start runs (on the test runs' WPF stand-in) up to the
''' licence check, which the stand-in licence client always refuses; and its command processor
''' answers text commands ("OBJECT VERB|parameters") with the results of its own handlers.
''' </summary>
Public Class Part001PlayoutTests
    Implements IDisposable

    Private ReadOnly _ProgramHomes As New List(Of String)

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each home In _ProgramHomes.Where(Function(h) IO.Directory.Exists(h))
            IO.Directory.Delete(home, True)
        Next
    End Sub

    ''' <summary>Runs the daemon with its own home folder; answers its exit code and console output.</summary>
    Private Function RunProgram(arguments As String) As Tuple(Of Integer, String)
        Dim home = IO.Path.Combine(IO.Path.GetTempPath(), "part001-" & Guid.NewGuid().ToString("N"))
        _ProgramHomes.Add(home)
        Dim info As New ProcessStartInfo("mono", $"""{IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MyriadPlayout6d.exe")}"" {arguments}") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardInput = True}
        info.EnvironmentVariables("HOME") = home
        info.EnvironmentVariables("XDG_DATA_HOME") = IO.Path.Combine(home, ".local", "share")
        Using p = Process.Start(info)
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return Tuple.Create(p.ExitCode, output)
        End Using
    End Function

    <Fact>
    Public Sub StartEndsAtTheLicenceCheckBeforeAnySettingsAreRead()
        Dim run = RunProgram("/Profile=Studio")

        Assert.Equal(CInt(GaldeLio.MyriadPlayout6d.Application.ExitCodesEnum.Unlicensed), run.Item1)
        Assert.Contains("Starting playout daemon", run.Item2)
        Assert.Contains("Checking license...", run.Item2)
        ' Refused, start-up stops before the profile's settings or the database are touched.
        Assert.DoesNotContain("Loading shared settings", run.Item2)
        Assert.DoesNotContain("Opening", run.Item2)
    End Sub

    Private Shared Function Perform(commandText As String) As PerformResult
        Return New Processor().PerformCommandAsync(commandText, "", ProcessorBase.CommandSourceEnum.UDP, 0).GetAwaiter().GetResult()
    End Function

    <Fact>
    Public Sub CommandsObjectReadsBackTheValueWritten()
        Dim result = Perform("COMMANDS WriteAndRead|42")

        Assert.Equal(PerformResult.ResultEnum.ReturnValue, result.Result)
        Assert.Equal("42", result.ReturnValue)
    End Sub

    <Fact>
    Public Sub CommandsObjectRefusesBadVerbsAndArguments()
        ' A wait needs a positive number of seconds; a verb the object lacks is refused by name.
        Dim wait = Perform("COMMANDS Wait|0")
        Assert.Equal(PerformResult.ResultEnum.Failed, wait.Result)

        Dim missing = Perform("COMMANDS Wait")
        Assert.Equal(PerformResult.ResultEnum.MissingParameters, missing.Result)

        Dim unknown = Perform("COMMANDS Frobnicate|1")
        Assert.Equal(PerformResult.ResultEnum.InvalidVerb, unknown.Result)
        Assert.Contains("Frobnicate", unknown.ResultMessage)
    End Sub

    <Fact>
    Public Sub ExternalOpenIsRefusedWhileNoDatabaseSettingsEnableIt()
        ' No database is open here, so no setting has enabled external commands.
        Dim result = Perform("EXTERNAL Open|part001-no-such-program")

        Assert.Equal(PerformResult.ResultEnum.Failed, result.Result)
        Assert.Equal(GaldeLio.MyriadPlayoutCore6.My.Resources.CommandInfoResources.ExternalOpenCommandsAreNotEnabledText, result.ResultMessage)
    End Sub

    <Fact>
    Public Sub MixerCommandsAreNotSupportedByThisProduct()
        Dim result = Perform("MIXER Fade|1")

        Assert.Equal(PerformResult.ResultEnum.UnknownCommand, result.Result)
    End Sub

End Class

''' <summary>
''' Part 001's commands on an open station: the now-playing items an ONAIR command sets are the ones
''' the next command reads back; LOG copies an hour of the station's log and sets its chain type;
''' PLAYERS acts on the station's media engine. The commands find the station through My.Application, and WPF allows
''' one Application per process (other parts' tests make theirs), so the daemon's Application and
''' its open station live in an application domain of their own.
''' </summary>
Public Class Part001OnAirTests
    Implements IDisposable

    Private ReadOnly _Domain As AppDomain
    Private ReadOnly _Host As Part001OnAirHost

    Public Sub New()
        _Domain = AppDomain.CreateDomain("part001-onair-" & Guid.NewGuid.ToString("N"), Nothing,
                                         New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory})
        _Host = DirectCast(_Domain.CreateInstanceAndUnwrap(GetType(Part001OnAirHost).Assembly.FullName, GetType(Part001OnAirHost).FullName), Part001OnAirHost)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        AppDomain.Unload(_Domain)
    End Sub

    <Fact>
    Public Sub NowPlayingSetOnAStationIsReadBack()
        Dim setAnswer = _Host.Perform("ONAIR SetOcp|1|[{""Title"":""Blue Monday"",""Artist"":""New Order""},{""Title"":""Temptation""}]")
        Assert.StartsWith("CommandSuccess|", setAnswer)

        Dim getAnswer = _Host.Perform("ONAIR GetOcp|1")
        Assert.StartsWith("CommandSuccess|", getAnswer)
        Dim items = JArray.Parse(getAnswer.Substring(getAnswer.IndexOf("|"c) + 1))
        Assert.Equal(2, items.Count)
        Assert.Equal("Blue Monday", items(0).Value(Of String)("Title"))
        Assert.Equal("New Order", items(0).Value(Of String)("Artist"))
        Assert.Equal("Temptation", items(1).Value(Of String)("Title"))
    End Sub

    <Fact>
    Public Sub OnAirStatusFollowsControlGrantedAndReleased()
        Assert.Equal("CommandSuccess|NotController", _Host.Perform("ONAIR GetStatus|1"))
        Assert.StartsWith("CommandSuccess|", _Host.Perform("ONAIR Request|1"))
        Assert.Equal("CommandSuccess|Controller", _Host.Perform("ONAIR GetStatus|1"))
        _Host.Perform("ONAIR Release|1")
        Assert.Equal("CommandSuccess|NotController", _Host.Perform("ONAIR GetStatus|1"))
    End Sub

    <Fact>
    Public Sub ShowInformationSetOnAStationIsReadBack()
        Assert.StartsWith("CommandSuccess|", _Host.Perform("ONAIR SetShowInfo|1|{""Reference"":12,""ShowName"":""Breakfast"",""ShowTitle"":""Wake up""}"))

        Dim getAnswer = _Host.Perform("ONAIR GetShowInfo|1")
        Assert.StartsWith("CommandSuccess|", getAnswer)
        Dim show = JObject.Parse(getAnswer.Substring(getAnswer.IndexOf("|"c) + 1))
        Assert.Equal(12, show.Value(Of Integer)("Reference"))
        Assert.Equal("Breakfast", show.Value(Of String)("ShowName"))
    End Sub

    <Fact>
    Public Sub MediaImportedIsFoundByItsId()
        Dim file = IO.Path.GetTempFileName()
        Try
            Assert.StartsWith("Success|", _Host.Perform($"MEDIA ImportFile|1|7|{file}"))

            Assert.Equal("Success|True", _Host.Perform("MEDIA Exists|7"))
            Assert.Equal("Success|False", _Host.Perform("MEDIA Exists|8"))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub AiMediaWithoutAScriptIsRefusedAndOnlyTheRenderCacheVerbRemovesTheItem()
        Dim file = IO.Path.GetTempFileName()
        Try
            Assert.StartsWith("Success|", _Host.Perform($"MEDIA ImportFile|1|7|{file}"))
            _Host.GiveStationAVoiceSource()

            Assert.StartsWith(PerformResult.ResultEnum.ParametersRequired.ToString & "|", _Host.Perform("AI CreateAiMedia|1| |7"))
            Assert.Equal("Success|True", _Host.Perform("MEDIA Exists|7"))
            Assert.Equal("Success|True", _Host.Perform("AI CreateRenderCacheAiMedia|1| |7"))
            Assert.Equal("Success|False", _Host.Perform("MEDIA Exists|7"))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub SystemCommandsAnswerDatesWithOffsetsAndRefuseUnknownIntervals()
        Dim before = Date.UtcNow.AddDays(1).ToString("yyyy-MM-dd")
        Dim answer = _Host.Perform("SYSTEM GetUTCDateWithOffset|Day|1|yyyy-MM-dd")
        Dim after = Date.UtcNow.AddDays(1).ToString("yyyy-MM-dd")
        ' The command reads the clock between the two readings here (midnight may fall between).
        Assert.True(answer = "Success|" & before OrElse answer = "Success|" & after, answer)

        Assert.StartsWith("MyriadDbRecordNotFound|", _Host.Perform("SYSTEM GetUTCDateWithOffset|Fortnight|1|yyyy-MM-dd"))
        Assert.StartsWith("InvalidParameterValues|", _Host.Perform("SYSTEM GetUTCDateWithOffset|Day"))
    End Sub

    <Fact>
    Public Sub LogHourCopiedIntoAnotherHourIsReadBackThereAndItsChainTypeSet()
        _Host.WriteLogItem("2026-12-14 10:00", 100, mediaId:=5)
        _Host.WriteLogItem("2026-12-14 10:00", 200, mediaId:=6)

        Assert.Equal(PerformResult.ResultEnum.Success.ToString & "|", _Host.Perform("LOG Copyhour|1|2026-12-14 10:00|1|2026-12-14 15:00"))
        Assert.Equal("5,6", _Host.ReadLogMediaIds("2026-12-14 15:00"))

        ' An hour that has items is never written over, and an hour is not copied onto itself.
        Assert.StartsWith(PerformResult.ResultEnum.Failed.ToString & "|", _Host.Perform("LOG Copyhour|1|2026-12-14 10:00|1|2026-12-14 15:00"))
        Assert.StartsWith(PerformResult.ResultEnum.StationIdNotValidOrStationNotOpen.ToString & "|", _Host.Perform("LOG Copyhour|1|2026-12-14 10:00|1|2026-12-14 10:30"))
        Assert.Equal("5,6", _Host.ReadLogMediaIds("2026-12-14 15:00"))
        ' The chain types the command's refusal names are taken, and the Log API reads the hour's items with the one set last.
        Assert.Equal(PerformResult.ResultEnum.Success.ToString & "|", _Host.Perform("LOG SetHourChainType|1|2026-12-14 15:00|auto"))
        Assert.Equal($"{CInt(LogItemChainTypeEnum.Auto)},{CInt(LogItemChainTypeEnum.Auto)}", _Host.ReadChainTypesThroughTheLogApi("2026-12-14 15:00"))
        Assert.Equal(PerformResult.ResultEnum.Success.ToString & "|", _Host.Perform("LOG SetHourChainType|1|2026-12-14 15:00|stop"))
        Assert.Equal($"{CInt(LogItemChainTypeEnum.Stop)},{CInt(LogItemChainTypeEnum.Stop)}", _Host.ReadChainTypesThroughTheLogApi("2026-12-14 15:00"))
    End Sub

    <Fact>
    Public Sub PlayersOfAnEngineWithoutPlayersAreCountedAndMalformedCommandsRefused()
        Assert.Equal(PerformResult.ResultEnum.NoErrorText.ToString & "|0", _Host.Perform("PLAYERS NumberPlayers|1"))
        ' The engine has no player 1 to play in; a play without its player index is refused before that.
        Assert.StartsWith(PerformResult.ResultEnum.NotAvailable.ToString & "|", _Host.Perform("PLAYERS Play|1|1"))
        Assert.StartsWith(PerformResult.ResultEnum.ParameterError.ToString & "|", _Host.Perform("PLAYERS Play|1"))
    End Sub

    <Fact>
    Public Sub PlayersCommandsOnAllPlayersSucceedAndAVolumeNeedsAPlayer()
        ' Ducking and muting act on every player of the engine (none here), so they name no player.
        Assert.Equal(PerformResult.ResultEnum.NoErrorText.ToString & "|", _Host.Perform("PLAYERS SetDucked|1|1|50"))
        Assert.Equal(PerformResult.ResultEnum.NoErrorText.ToString & "|", _Host.Perform("PLAYERS MuteAll|1|0"))
        Assert.StartsWith(PerformResult.ResultEnum.CommonError.ToString & "|", _Host.Perform("PLAYERS SetVolume|1|0|50"))
    End Sub

    <Fact>
    Public Sub StationsThatAreNotOpenAndBadJsonAreRefused()
        Assert.StartsWith("FailedParameterInvalid|", _Host.Perform("ONAIR GetOcp|2"))
        Assert.StartsWith("FailedToRun|", _Host.Perform("ONAIR SetOcp|1|not json"))
        Assert.StartsWith("FailedParameterMissing|", _Host.Perform("ONAIR SetOcp|1"))
    End Sub

End Class

''' <summary>The daemon's Application with station 1 open (on-air control, log, automation engine and a media engine with no players), and its command processor.</summary>
Public Class Part001OnAirHost
    Inherits MarshalByRefObject

    Private ReadOnly _Processor As Processor
    Private ReadOnly _Station As ActiveStationInfo
    Private ReadOnly _Log As MyriadLog

    Public Sub New()
        Dim app As New GaldeLio.MyriadPlayout6d.Application()
        Dim database As New MyriadDatabase
        ' The daemon sets its database when it opens it at start; here it is set as that start would.
        GetType(GaldeLio.MyriadPlayout6d.Application).GetProperty("MyriadDatabase").SetValue(app, database)
        Dim info As New StationInfo With {.StationId = 1, .StationName = "Studio"}
        database.WriteStationInfo(info)
        _Log = database.GetSharedPlayoutLog(1, True)
        Dim station As New ActiveStationInfo(database, info, New GaldeLio.MyriadMediaEngineCore6.MediaEngine, Nothing, Nothing, app, True) With {
            .OnAir = New OnAirControl, .MyriadLog = _Log, .Qae = New QnxtAudioEngine(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)}
        app.ActiveStations.Add(1, station)
        ' The directory the station's programs share holds the presenter's account (password "on air"), which part 005's sessions sign in to the hub with.
        Part001ApiHost.OpenDirectoryWithUser(app, "presenter")
        _Station = station
        _Processor = New Processor()
    End Sub

    Private _OcpLink As GaldeLio.MyriadPlayout6d.Connections.Ocp6Connection

    ''' <summary>Makes the station's OCP link as the daemon makes it for an on-air station (control granted,
    ''' information updates on) and asks it to connect; True once it is connected.</summary>
    Public Function ConnectOcp(address As String, stationReference As String) As Boolean
        _Station.OnAir.IsSendingInformationUpdatesEnabled = True
        _Station.OnAir.RequestOnAirControl(OnAirControl.RequestReasonEnum.LocalInitiated, True)
        _OcpLink = New GaldeLio.MyriadPlayout6d.Connections.Ocp6Connection(1) With {
            .Settings = New Stations.Settings.Connections.OcpSettings With {.ComputerAddress = address, .StationReference = stationReference}}
        _OcpLink.OnAirControl = _Station.OnAir
        _Station.ExternalConnections.Add(_OcpLink)
        If Not _OcpLink.RequestConnection(True) Then Return False
        Dim deadline = Date.UtcNow.AddSeconds(30)
        While Not _OcpLink.IsConnected AndAlso Date.UtcNow < deadline
            Threading.Thread.Sleep(100)
        End While
        Return _OcpLink.IsConnected
    End Function

    ''' <summary>The OCP station status the link last heard (as a number) and the issue caption it shows: "status|caption".</summary>
    Public Function OcpStatus() As String
        Return $"{CInt(_OcpLink.OcpStationStatus)}|{_OcpLink.ConnectionStatusIssueCaption}"
    End Function

    Public Sub ReleaseOcp()
        _OcpLink?.ReleaseConnectionAsync(OnAirControl.ReleaseReasonEnum.ClosingStation).Wait()
    End Sub

    Private _WebHost As IDisposable

    ''' <summary>Serves the daemon's web host (its StartupWebApp, as its web service host starts it) on a free port of 127.0.0.1; answers the port.</summary>
    Public Function Serve() As Integer
        Dim port = FreePort()
        Dim startup = GetType(GaldeLio.MyriadPlayout6d.Application).Assembly.GetType("GaldeLio.MyriadPlayout6d.Connections.StartupWebApp", True)
        _WebHost = DirectCast(GetType(Microsoft.Owin.Hosting.WebApp).GetMethod("Start").MakeGenericMethod(startup).Invoke(Nothing, {$"http://127.0.0.1:{port}/BrMyriadPlayoutEngine/v6/"}), IDisposable)
        Return port
    End Function

    Public Sub StopServing()
        _WebHost?.Dispose()
    End Sub

    ''' <summary>Sets an AI voice source (Azure) in station 1's settings.</summary>
    Public Sub GiveStationAVoiceSource()
        Dim settings = _Log.MyriadDatabase.GetStationSettings(1, True)
        settings.aiVoiceLink.VoiceSource = StationSettings.AiVoiceLinkSettingsClass.VoiceSourceEnum.Azure
        _Log.MyriadDatabase.WriteStationSettingsAsync(settings, True).Wait()
    End Sub

    ''' <summary>Writes an item into the log hour (a local time) at the index.</summary>
    Public Sub WriteLogItem(hour As String, index As Integer, mediaId As Integer)
        _Log.WriteNewItem(New LogItem With {.MediaId = mediaId, .ItemSequence = New LogItemSequence(HourBase(hour), index)}, True)
    End Sub

    ''' <summary>The media ids of the log hour's items, in order.</summary>
    Public Function ReadLogMediaIds(hour As String) As String
        Dim base = HourBase(hour)
        Return String.Join(",", _Log.ReadItems(New LogItemSequence(base, 0), New LogItemSequence(base, MyriadLog.SequenceLastHourIndex), LogItemAdditionalInfoEnum.None).Select(Function(i) i.MediaId))
    End Function

    ''' <summary>The chain types (as numbers) of the log hour's items as the Log API's ReadItems answers them, in order.</summary>
    Public Function ReadChainTypesThroughTheLogApi(hour As String) As String
        Dim base = CInt(HourBase(hour))
        Return String.Join(",", New GaldeLio.MyriadPlayout6d.Connections.Api.LogController().ReadItems(1, base, base, LogItemAdditionalInfoEnum.None).Result.Select(Function(i) CInt(i.ChainType)))
    End Function

    Private Shared Function HourBase(hour As String) As Long
        Return LogItemSequence.GetSequenceBaseFromUtcDateTime(Date.Parse(hour, Globalization.CultureInfo.InvariantCulture).ToUniversalTime)
    End Function

    ''' <summary>Runs the command; answers "Result|ReturnValue".</summary>
    Public Function Perform(commandText As String) As String
        Dim result = _Processor.PerformCommandAsync(commandText, "", ProcessorBase.CommandSourceEnum.UDP, 0).GetAwaiter().GetResult()
        Return $"{result.Result}|{result.ReturnValue}"
    End Function

End Class
