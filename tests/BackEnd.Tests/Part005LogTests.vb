Imports System.IO
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadRemote6.Serverd
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' Part 005's log editing and scheduling pieces through its hub, made as the program makes it (the
''' Application and engine in an application domain of their own, as WPF allows one Application per
''' process): log items written, read back in order, moved and deleted, a clock
''' written and read back by a signed-in session, an hour auto-scheduled from its assigned clock, a clock
''' assignment set imported, an hour auto-scheduled by task, log items made a clock, a scheduling preset kept and deleted (on
''' the station asked for), a clock
''' listed and counted, the default station rules read back, a media item found by a scheduling report, deck shifts refused behind the
''' Schedule Pro check, and calls from a caller that has no session refused; an hour's mode read with its start
''' by name, an hour's and a clock's items timed by their lengths, the first item after a time found, an hour added
''' with its title and artist ids resolved, an hour added keeping its last-modified time, a log range refreshed from its media items by task, log items made from
''' media items with their titles, lengths and artists and read back with them once written, a log item filled from a
''' media item answered in a form that serialises, the tasks kept by a reload through the Web API, and log items read by a
''' client older than 5.25 (by sequence and count, as neighbours, for display) read back unchanged by a newer client.
''' </summary>
Public Class Part005LogTests
    Implements IDisposable

    Private ReadOnly _Domain As AppDomain
    Private ReadOnly _Host As Part005LogHost

    Public Sub New()
        _Domain = AppDomain.CreateDomain("part005log-" & Guid.NewGuid.ToString("N"), Nothing,
                                         New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory})
        _Host = DirectCast(_Domain.CreateInstanceAndUnwrap(GetType(Part005LogHost).Assembly.FullName, GetType(Part005LogHost).FullName), Part005LogHost)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        AppDomain.Unload(_Domain)
    End Sub

    <Fact>
    Public Sub LogItemsWrittenIntoAnHourAreReadBackInOrderThenMovedAndDeleted()
        _Host.SignInWithStation1("session-1")
        Dim hour = Date.UtcNow.Date.AddDays(1).AddHours(9)

        Dim references = _Host.WriteItems("session-1", hour, "News", "Song", "Advert")
        Assert.All(references, Sub(r) Assert.True(r > 0, "an item was not written"))
        Assert.Equal("News,Song,Advert", _Host.ReadTitles("session-1", hour))

        Assert.True(_Host.MoveBefore("session-1", references(2), references(0)))
        Assert.True(_Host.Delete("session-1", references(1)))
        Assert.Equal("Advert,News", _Host.ReadTitles("session-1", hour))
    End Sub

    <Fact>
    Public Sub AnHoursModeIsReadWithItsHourStartByItsName()
        _Host.SignInWithStation1("session-1")
        Dim hour = Date.UtcNow.Date.AddDays(1).AddHours(9)
        _Host.WriteItems("session-1", hour, "News")

        Assert.Equal("Auto", _Host.ChangeAndReadHourMode("session-1", hour, GaldeLio.MyriadPlayoutCore6.QaeModeEnum.Auto))
        ' Live stands at Standby's number in the log's modes, which have no Live.
        Assert.Equal("Unknown", _Host.ChangeAndReadHourMode("session-1", hour, GaldeLio.MyriadPlayoutCore6.QaeModeEnum.Live))
    End Sub

    <Fact>
    Public Sub AnHoursItemsAreTimedFromItsStartByTheLengthsOfTheItemsBeforeThem()
        _Host.SignInWithStation1("session-1")
        Dim hour = Date.UtcNow.Date.AddDays(1).AddHours(9)
        _Host.WriteTimedItems("session-1", hour, {"News", "Song"}, {3, 4})

        Assert.Equal("True News 09:00-09:03,Song 09:03-09:07", _Host.UpdateAndReadStartTimes("session-1", hour))
    End Sub

    <Fact>
    Public Sub AClocksItemsAreTimedByTheirLengthsAndItsLengthIsTheirSum()
        _Host.SignInWithStation1("session-1")

        Assert.Equal("00:00-00:02,00:02-00:07 | 00:07:00", _Host.ClockTimings("session-1", 2, 5))
    End Sub

    <Fact>
    Public Sub TimingAClockWithoutAClockFails()
        _Host.SignInWithStation1("session-1")

        Assert.Equal("False No clock supplied", _Host.ClockTimingsWithoutAClock("session-1"))
    End Sub

    <Fact>
    Public Sub TheFirstItemAfterATimeIsTheFirstToStartAtOrAfterIt()
        _Host.SignInWithStation1("session-1")
        Dim hour = Date.UtcNow.Date.AddDays(1).AddHours(10)
        _Host.WriteTimedItems("session-1", hour, {"News", "Song", "Advert"}, {3, 4, 1})

        Assert.Equal("Song", _Host.FirstItemAfter("session-1", hour.AddMinutes(2)))
        Assert.Equal("(none)", _Host.FirstItemAfter("session-1", hour.AddMinutes(9)))
    End Sub

    <Fact>
    Public Sub AnHourAddedWithIdsResolvedTakesItsTitleAndArtistIdsFromTheLibrary()
        _Host.SignInWithStation1("session-1")

        Assert.Equal("True True True timed", _Host.AddHourResolvingIds("session-1", Date.UtcNow.Date.AddDays(1).AddHours(11), "Morning News", "The Band"))
    End Sub

    <Fact>
    Public Sub ALogRefreshedByTaskTakesItsItemsTitlesArtistsAndLengthsFromTheirMediaItems()
        _Host.SignInWithStation1("session-1")
        Dim hour = Date.UtcNow.Date.AddDays(1).AddHours(12)

        Assert.Equal("Completed: New Title The Band 00:03:30", _Host.RefreshFromMediaItem("session-1", hour, 61, "New Title", "The Band", TimeSpan.FromSeconds(210)))
    End Sub

    <Fact>
    Public Sub LogItemsMadeFromMediaItemsCarryTheirTitlesLengthsAndArtists()
        _Host.SignInWithStation1("session-1")

        Assert.Equal("Morning News 00:02:00 The Band | Evening Song 00:04:00 The Singer", _Host.NewLogItemsFromMediaItems("session-1", Nothing))
    End Sub

    <Fact>
    Public Sub LogItemsMadeFromMediaItemsAndWrittenAreReadBackWithTheirArtists()
        _Host.SignInWithStation1("session-1")

        Assert.Equal("The Band | The Singer", _Host.NewLogItemsFromMediaItems("session-1", Date.UtcNow.Date.AddDays(1).AddHours(13)))
    End Sub

    <Fact>
    Public Sub ALogItemFilledFromAMediaItemIsAnsweredInAFormThatSerialises()
        _Host.SignInWithStation1("session-1")

        Assert.Equal("Morning News", _Host.FillAndSerialiseLogItem("session-1", "Morning News"))
    End Sub

    <Fact>
    Public Sub ATaskReloadThroughTheWebApiSucceedsAndKeepsTheTasksHeld()
        _Host.SignInWithStation1("session-1")

        Assert.Equal("True True", _Host.ReloadTasksKeepingOne("session-1"))
    End Sub

    <Fact>
    Public Sub AClockWrittenThroughTheHubIsReadBack()
        _Host.SignInWithStation1("session-1")

        Assert.Equal("True Breakfast 1", _Host.WriteAndReadClock("session-1", "Breakfast"))
        ' A clock item's end trigger that names a type outside the libraries is refused.
        Assert.StartsWith("Error resolving type specified in JSON 'System.Text.StringBuilder", _Host.WriteAndReadClock("session-1", "Drive", New Text.StringBuilder("Fade")))
    End Sub

    <Fact>
    Public Sub AnHourIsAutoScheduledWithTheClockItsAssignmentSetGivesIt()
        _Host.SignInWithStation1("session-1")
        Dim hour = Date.UtcNow.Date.AddDays(2).AddHours(7)
        Assert.True(_Host.AssignClock("session-1", hour, "Jingle", "Song") > 0, "the clock assignment set was not written")

        Assert.StartsWith("False No clock is assigned", _Host.PreScheduleCheck("session-1", hour.AddHours(1)))
        Assert.Equal("True ", _Host.PreScheduleCheck("session-1", hour))
        Assert.Equal("True True", _Host.AutoSchedule("session-1", hour))
        Assert.Equal("Jingle,Song", _Host.ReadTitles("session-1", hour))
    End Sub

    <Fact>
    Public Sub AnHourAutoScheduledByTaskHoldsItsClocksItemsOnceTheTaskCompletes()
        _Host.SignInWithStation1("session-1")
        Dim hour = Date.UtcNow.Date.AddDays(3).AddHours(8)
        Assert.True(_Host.AssignClock("session-1", hour, "News", "Song") > 0, "the clock assignment set was not written")

        Assert.Equal("Completed", _Host.AutoScheduleByTask("session-1", hour))
        Assert.Equal("News,Song", _Host.ReadTitles("session-1", hour))
    End Sub

    <Fact>
    Public Sub AClockAssignmentSetSerialisedIsImportedAsANewSetOfTheSessionsStation()
        _Host.SignInWithStation1("session-1")

        Assert.Equal("0 1 Week Imported with brackets 1", _Host.SerialiseAndImportAssignmentSet("session-1", "Week"))
    End Sub

    <Fact>
    Public Sub LogItemsConvertedIntoAClockKeepTheirOrder()
        _Host.SignInWithStation1("session-1")

        Assert.Equal("News,Song", _Host.ConvertItemsToClock("session-1", "News", "Song"))
    End Sub

    <Fact>
    Public Sub ASchedulingPresetWrittenIsReadBack()
        _Host.SignInWithStation1("session-1")

        Assert.Equal("True Weekend", _Host.WriteAndReadPreset("session-1", "Weekend"))
    End Sub

    <Fact>
    Public Sub ASchedulingPresetDeletedIsNoLongerListed()
        _Host.SignInWithStation1("session-1")

        Assert.Equal("True Weekday", _Host.WriteAndDeletePreset("session-1", "Weekend", "Weekday"))
    End Sub

    <Fact>
    Public Sub ASchedulingPresetIsWrittenToAndDeletedFromTheStationAskedFor()
        _Host.SignInWithStation1("session-1")

        Assert.Equal("True [Evening] [] True []", _Host.WriteAndDeletePresetOfStation("session-1", 2, "Evening"))
    End Sub

    <Fact>
    Public Sub AnHourAddedKeepingItsLastModifiedTimeWithoutASequenceItemIsAnsweredAsAdded()
        _Host.SignInWithStation1("session-1")
        Dim hour = Date.UtcNow.Date.AddDays(1).AddHours(17)

        Assert.Equal("True  | News", _Host.AddHourKeepingLastModified("session-1", hour, "News"))
    End Sub

    <Fact>
    Public Sub AClockWrittenIsListedAndCounted()
        _Host.SignInWithStation1("session-1")

        Assert.Equal("Breakfast | 1", _Host.WriteClockThenListAndCount("session-1", "Breakfast"))
    End Sub

    <Fact>
    Public Sub ARulesSetWrittenAsTheDefaultReadsBackAsTheDefaultUntilAnotherIsSet()
        _Host.SignInWithStation1("session-1")

        Assert.Equal("Pop | Rock | Pop:False,Rock:True", _Host.DefaultRulesRoundTrip("session-1", "Pop", "Rock"))
    End Sub

    <Fact>
    Public Sub RulesWhoseCriteriaNameATypeOutsideTheRulesAreRefusedAndThoseOfTheRulesOwnTypesWritten()
        _Host.SignInWithStation1("session-1")

        Assert.Equal("True | Own:False", _Host.WriteRulesWithCriteria("session-1", "Own", criteriaOfARulesType:=True))
        Assert.Equal("0 | Own:False", _Host.WriteRulesWithCriteria("session-1", "Other", criteriaOfARulesType:=False))
    End Sub

    <Fact>
    Public Sub ASessionWhoseUserHasNoPermissionsMayNotChangeLiveReadScripts()
        _Host.SignInWithStation1("session-1")

        Assert.Equal("False False | Morning", _Host.ChangeLiveReadScriptsWithoutPermissions("session-1"))
    End Sub

    <Fact>
    Public Sub AMediaItemWrittenIsFoundByTheTestedItemsReport()
        _Host.SignInWithStation1("session-1")

        Assert.Equal("True | False", _Host.TestedItemsReportFor("session-1", 41, 42))
    End Sub

    <Fact>
    Public Sub DeckShiftsAreRefusedWhileTheStationIsNotScheduleProEnabled()
        _Host.SignInWithStation1("session-1")

        Assert.Equal("This station not schedule pro enabled", _Host.ReadDeckShifts("session-1"))
    End Sub

    ' Items as "type play-rate trim-mode": as written, and as a client older than 5.25 is answered.
    Private Const AsWritten As String = "MultiAttributeItem 1.03 3,Song 0.97 2,Song 1.02 3"
    Private Const AsAnOlderClientSeesThem As String = "Song 0 1,Song 0 0,Song 0 1"

    <Fact>
    Public Sub LogItemsAnOlderClientReadsBySequenceAndCountReadBackUnchangedByANewerClient()
        Dim hour = Date.UtcNow.Date.AddDays(1).AddHours(14)
        _Host.WriteStretchedItemsForTwoClients(hour)

        Assert.Equal($"{AsAnOlderClientSeesThem} | {AsAnOlderClientSeesThem}", _Host.ReadBySequenceAndCountByTheOlderClient(hour))
        Assert.Equal(AsWritten, _Host.ReadByTheNewerClient(hour))
    End Sub

    <Fact>
    Public Sub LogItemsAnOlderClientReadsAsNeighboursReadBackUnchangedByANewerClient()
        Dim hour = Date.UtcNow.Date.AddDays(1).AddHours(15)
        Dim references = _Host.WriteStretchedItemsForTwoClients(hour)

        Assert.Equal("Song 0 1,Song 0 1", _Host.ReadNeighboursByTheOlderClient(references(1)))
        Assert.Equal(AsWritten, _Host.ReadByTheNewerClient(hour))
    End Sub

    <Fact>
    Public Sub LogItemsAnOlderClientReadsForDisplayReadBackUnchangedByANewerClient()
        Dim hour = Date.UtcNow.Date.AddDays(1).AddHours(16)
        _Host.WriteStretchedItemsForTwoClients(hour)

        Assert.Equal(AsAnOlderClientSeesThem, _Host.ReadForDisplayByTheOlderClient(hour))
        Assert.Equal(AsWritten, _Host.ReadByTheNewerClient(hour))
    End Sub

    <Fact>
    Public Sub LogAndClockCallsWithoutASessionAreRefused()
        Assert.StartsWith("False", _Host.ReadHourWithoutSession())
        Assert.Equal(0, _Host.WriteClockWithoutSession())
    End Sub

End Class

''' <summary>Part005StationHost's program: a signed-in session with station 1 open, and hubs made for a caller that never signed in.</summary>
Public Class Part005LogHost
    Inherits Part005StationHost

    Private Shared Function Hub(Optional connectionId As String = "no-session") As ConnectionSr
        Return New ConnectionSr With {.Context = New Microsoft.AspNet.SignalR.Hubs.HubCallerContext(connectionId)}
    End Function

    ''' <summary>
    ''' Signs the session in with station 1 open, as OpenStation leaves it once the station enabler check has passed
    ''' for a code with remote scheduling (the check itself is not made to pass).
    ''' </summary>
    Public Sub SignInWithStation1(connectionId As String)
        ' The engine's own database, as its start opens it (the enabler's features are merged with the server's there).
        OpenDatabase("MyriadPlayout")
        GiveOpenStation(connectionId, 1)
        Dim connection = RemoteConnectionManager.GetFromSessionId(connectionId)
        Dim enabler As New GaldeLio.MyriadDatabaseCore6.Stations.StationEnablerCodeInfo With {.AnywhereSchedule = True}
        GetType(RemoteConnection).GetMethod("UpdateConnectionEnabledFeatures", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(connection, {enabler})
    End Sub

    Private Shared Function HourSequences(hourUtc As Date) As (First As LogItemSequence, Last As LogItemSequence)
        Dim sequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(hourUtc)
        Return (New LogItemSequence(sequenceBase, 0), New LogItemSequence(sequenceBase, MyriadLog.SequenceLastHourIndex))
    End Function

    ''' <summary>Writes new items with these titles into the hour, one after another; answers their references.</summary>
    Public Function WriteItems(connectionId As String, hourUtc As Date, ParamArray titles As String()) As Integer()
        Dim sequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(hourUtc)
        Return titles.Select(Function(title, index) Hub(connectionId).WriteNewLogItem(1, New LogItem With {
            .ItemTitle = title, .ItemSequence = New LogItemSequence(sequenceBase, (index + 1) * 100)}).Result).ToArray()
    End Function

    ''' <summary>Writes new items with these titles and lengths (in minutes) into the hour, one after another.</summary>
    Public Sub WriteTimedItems(connectionId As String, hourUtc As Date, titles As String(), minutes As Integer())
        Dim sequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(hourUtc)
        For index = 0 To titles.Length - 1
            Hub(connectionId).WriteNewLogItem(1, New LogItem With {.ItemTitle = titles(index), .TotalLength = TimeSpan.FromMinutes(minutes(index)),
                .ItemSequence = New LogItemSequence(sequenceBase, (index + 1) * 100)})
        Next
    End Sub

    ''' <summary>Sets the hour's mode through the hub; answers the mode its hour start reads with.</summary>
    Public Function ChangeAndReadHourMode(connectionId As String, hourUtc As Date, mode As GaldeLio.MyriadPlayoutCore6.QaeModeEnum) As String
        If Not Hub(connectionId).ChangeLogHourMode(1, CInt(LogItemSequence.GetSequenceBaseFromUtcDateTime(hourUtc)), mode).Result Then Return "not changed"
        Return Hub(connectionId).ReadLogHourStartItems(1, hourUtc, hourUtc).Result.Result.Single.HourMode.ToString()
    End Function

    ''' <summary>Updates the hour's start times through the hub; answers "success title start-end,..." as the items read back.</summary>
    Public Function UpdateAndReadStartTimes(connectionId As String, hourUtc As Date) As String
        Dim updated = Hub(connectionId).UpdateHourStartTimes(1, New UpdateStartTimesStructure With {.SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(hourUtc)})
        Dim hour = HourSequences(hourUtc)
        Dim items = Hub(connectionId).ReadLogItemsFromSequence(1, hour.First, hour.Last, LogItemAdditionalInfoEnum.None, "").Result
        Return $"{updated.Result} " & String.Join(",", items.Select(Function(i) $"{i.ItemTitle} {i.EstimatedStartDateTimeUtc:HH:mm}-{i.EstimatedEndUtc:HH:mm}"))
    End Function

    ''' <summary>
    ''' Writes a clock of items of these lengths (in minutes); answers its items' times as ReadClockWithParams gives them
    ''' with their information and the clock's length as UpdateClockItemsStartTimes gives it.
    ''' </summary>
    Public Function ClockTimings(connectionId As String, ParamArray minutes As Integer()) As String
        Dim clock As New Schedule.Clock With {.ClockName = "Breakfast", .StationId = 1}
        clock.ClockItems.AddRange(minutes.Select(Function(m) New LogItem With {.TotalLength = TimeSpan.FromMinutes(m)}))
        Dim reference = Hub(connectionId).WriteClock(JObject.FromObject(clock)).Result.Result
        Dim read = Hub(connectionId).ReadClockWithParams(New GaldeLio.MyriadPlayoutCore6.Connections.RES.IScheduleSr.ReadClockParams With {.ClockReference = reference, .PopulateLogItemInfo = True}).Result
        If Not read.Success Then Return read.FailOrExceptionMessage
        Dim length = Hub(connectionId).UpdateClockItemsStartTimes(JObject.FromObject(clock), Nothing, TimeSpan.Zero, 0).Result.ResultTimeSpan
        Return String.Join(",", read.Result.ClockItems.Select(Function(i) $"{i.EstimatedStartDateTimeUtc:HH:mm}-{i.EstimatedEndUtc:HH:mm}")) & $" | {length}"
    End Function

    ''' <summary>UpdateClockItemsStartTimes given no clock: "Success failure text".</summary>
    Public Function ClockTimingsWithoutAClock(connectionId As String) As String
        Dim result = Hub(connectionId).UpdateClockItemsStartTimes(Nothing, Nothing, TimeSpan.Zero, 0).Result
        Return $"{result.Success} {result.FailMessage}"
    End Function

    ''' <summary>The title of the item the hub finds first after the time, or "(none)".</summary>
    Public Function FirstItemAfter(connectionId As String, timeUtc As Date) As String
        Dim sequence = Hub(connectionId).ReadLogFirstItemSequenceAfterTime(1, timeUtc).Result
        If sequence.Reference = 0 Then Return "(none)"
        Return Hub(connectionId).ReadLogItemsFromSequence(1, sequence, sequence, LogItemAdditionalInfoEnum.None, "").Result.Single.ItemTitle
    End Function

    ''' <summary>
    ''' Adds an hour of one item of the title and artist through the hub with its ids resolved (the artist already in the
    ''' library); answers "added title-id-as-the-library's artist-id-as-the-library's" for the item read back.
    ''' </summary>
    Public Function AddHourResolvingIds(connectionId As String, hourUtc As Date, title As String, artist As String) As String
        Dim artistId = Hub(connectionId).ReadOrInsertArtist(artist).Result.Result
        Dim item As New LogItem With {.ItemTitle = title, .ItemSequence = New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(hourUtc), 100)}
        item.Artists.Add(New GaldeLio.MyriadMediaEngineCore6.ArtistInfo With {.ArtistName = artist})
        Dim added = Hub(connectionId).AddLogHour(New GaldeLio.MyriadPlayoutCore6.Connections.RES.AddLogHourParams With {
            .StationId = 1, .HourDateTimeUtc = hourUtc, .ResolveIds = True, .UpdateTiming = True, .LogItems = New List(Of LogItem) From {item}}).Result
        Dim read = Hub(connectionId).ReadLogItemsFromSequence(1, item.ItemSequence, item.ItemSequence, LogItemAdditionalInfoEnum.None, "").Result.Single
        Dim titleId = Hub(connectionId).ReadOrInsertItemTitle(title).Result.Result
        Return $"{added.Result} {read.ItemTitleId = titleId} {read.Artists.Single.ArtistId = artistId}{If(read.EstimatedStartDateTimeUtc = hourUtc, " timed", "")}"
    End Function

    ''' <summary>Waits for the task to leave Running; answers its final status.</summary>
    Private Shared Function WaitForTask(connectionId As String, taskGuid As Guid) As String
        Dim status = Hub(connectionId).GetTaskStatus(taskGuid).Result.Result
        For attempt = 1 To 100
            If status.Status <> MyriadTasks.MyriadTaskBase.TaskStatusEnum.Running Then Exit For
            Threading.Thread.Sleep(50)
            status = Hub(connectionId).GetTaskStatus(taskGuid).Result.Result
        Next
        Return status.Status.ToString()
    End Function

    ''' <summary>
    ''' Writes a media item and a log item of another title that plays it into the hour, then refreshes the hour by task
    ''' through the hub; answers "final status: title artist length" of the log item read back.
    ''' </summary>
    Public Function RefreshFromMediaItem(connectionId As String, hourUtc As Date, mediaId As Integer, title As String, artist As String, length As TimeSpan) As String
        Dim media As New GaldeLio.MyriadMediaEngineCore6.MediaItem With {.MediaId = mediaId, .ItemTitle = title, .TotalLength = length}
        media.Artists.Add(New GaldeLio.MyriadMediaEngineCore6.ArtistInfo With {.ArtistName = artist})
        RemoteConnectionManager.GetFromSessionId(connectionId).MyriadDatabase.Media.WriteItem(media, MediaItemAdditionalInfoEnum.None, MyriadMedia.WriteMediaItemFlags.None)
        Dim sequence As New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(hourUtc), 100)
        Hub(connectionId).WriteNewLogItem(1, New LogItem With {.ItemTitle = "Old Title", .MediaId = mediaId, .ItemSequence = sequence})
        Part005Host.DetachTheEnginesTaskListHandlers()
        Dim started = Hub(connectionId).RefreshLogByTask(1, 0, New MyriadTasks.RefreshLogMyriadTask.LogRefreshParams With {.StartHourUtc = hourUtc, .EndHourUtc = hourUtc}).Result
        If Not started.Success Then Return started.FailOrExceptionMessage
        Dim status = WaitForTask(connectionId, started.Result)
        Dim read = Hub(connectionId).ReadLogItemsFromSequence(1, sequence, sequence, LogItemAdditionalInfoEnum.None, "").Result.Single
        Return $"{status}: {read.ItemTitle} {String.Join(",", read.Artists.Select(Function(a) a.ArtistName))} {read.TotalLength}"
    End Function

    ''' <summary>A media item as a client sends it.</summary>
    Private Shared Function Media(mediaId As Integer, title As String, artist As String, minutes As Integer) As GaldeLio.MyriadMediaEngineCore6.MediaItem
        Dim item As New GaldeLio.MyriadMediaEngineCore6.MediaItem With {.MediaId = mediaId, .ItemTitle = title, .TotalLength = TimeSpan.FromMinutes(minutes)}
        item.Artists.Add(New GaldeLio.MyriadMediaEngineCore6.ArtistInfo With {.ArtistName = artist})
        Return item
    End Function

    ''' <summary>
    ''' Makes log items of two media items through the hub; answers "title length artists | ..." as answered, or, given an
    ''' hour, writes them into it and answers their artists as read back.
    ''' </summary>
    Public Function NewLogItemsFromMediaItems(connectionId As String, hourUtc As Date?) As String
        Dim items = {Media(71, "Morning News", "The Band", 2), Media(72, "Evening Song", "The Singer", 4)}.Select(Function(m) Hub(connectionId).GetNewLogItemFromMediaItem(1, m)).ToList()
        If items.Any(Function(i) Not i.Success) Then Return items.First(Function(i) Not i.Success).FailOrExceptionMessage
        If hourUtc Is Nothing Then Return String.Join(" | ", items.Select(Function(i) $"{i.Result.ItemTitle} {i.Result.TotalLength} {String.Join(",", i.Result.Artists.Select(Function(a) a.ArtistName))}"))
        Dim hour = HourSequences(hourUtc.Value)
        For index = 0 To items.Count - 1
            items(index).Result.ItemSequence = New LogItemSequence(hour.First.SequenceBase, (index + 1) * 100)
            Hub(connectionId).WriteNewLogItem(1, items(index).Result)
        Next
        Dim read = Hub(connectionId).ReadLogItemsFromSequence(1, hour.First, hour.Last, LogItemAdditionalInfoEnum.None, "").Result
        Return String.Join(" | ", read.Select(Function(i) String.Join(",", i.Artists.Select(Function(a) a.ArtistName))))
    End Function

    ''' <summary>Fills a new log item from a media item through the hub; answers the title the answer's JSON carries, or the refusal.</summary>
    Public Function FillAndSerialiseLogItem(connectionId As String, title As String) As String
        Dim filled = Hub(connectionId).FillExistingLogItemFromMediaItem(New LogItem, Media(73, title, "The Band", 3), MyriadLog.FillLogItemChainTypeEnum.None)
        If Not filled.Success Then Return filled.FailOrExceptionMessage
        Return JToken.FromObject(filled.Result).Value(Of String)("ItemTitle")
    End Function

    ''' <summary>Starts the hub's test task, reloads the tasks through the Web API; answers "reload-result task-still-listed".</summary>
    Public Function ReloadTasksKeepingOne(connectionId As String) As String
        Part005Host.DetachTheEnginesTaskListHandlers()
        Dim taskGuid = Hub(connectionId).CreateTestTask().Result.Result
        Dim reloaded = Send("TaskManager/ReloadMyriadTasks")
        Dim listed = Send($"TaskManager/GetTaskByGuid?taskGuid={taskGuid}")
        Return $"{JObject.Parse(reloaded.Substring(4)).Value(Of Boolean)("Result")} {listed.Contains(taskGuid.ToString())}"
    End Function

    ''' <summary>The hour's items' titles in log order, or the refusal.</summary>
    Public Function ReadTitles(connectionId As String, hourUtc As Date) As String
        Dim hour = HourSequences(hourUtc)
        Dim result = Hub(connectionId).ReadLogItemsFromSequence(1, hour.First, hour.Last, LogItemAdditionalInfoEnum.None, "")
        If Not result.Success Then Return result.FailOrExceptionMessage
        Return String.Join(",", result.Result.Select(Function(i) i.ItemTitle))
    End Function

    ''' <summary>Moves the item with the reference to just before the other; answers whether a sequence in the hour came back.</summary>
    Public Function MoveBefore(connectionId As String, reference As Integer, beforeReference As Integer) As Boolean
        Dim item = Hub(connectionId).ReadLogItemSequence(1, reference).Result
        Dim before = Hub(connectionId).ReadLogItemSequence(1, beforeReference).Result
        Dim result = Hub(connectionId).MoveLogItem(1, item, before)
        Return result.Success AndAlso result.Result IsNot Nothing AndAlso result.Result.SequenceBase = before.SequenceBase
    End Function

    Public Function Delete(connectionId As String, reference As Integer) As Boolean
        Return Hub(connectionId).DeleteLogItemAsync(1, reference, False, False).Result.Result
    End Function

    ''' <summary>Writes a clock (with an item holding the end trigger, when given) as a client sends it and reads it back; answers "same-reference name station", or the refusal.</summary>
    Public Function WriteAndReadClock(connectionId As String, name As String, Optional endTrigger As Object = Nothing) As String
        Dim clock As New Schedule.Clock With {.ClockName = name, .StationId = 1}
        If endTrigger IsNot Nothing Then clock.ClockItems.Add(New LogItem With {.EndTriggers = New List(Of Object) From {endTrigger}})
        Dim written = Hub(connectionId).WriteClock(JObject.FromObject(clock, New Newtonsoft.Json.JsonSerializer With {.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto})).Result
        If written.Result = 0 Then Return written.FailOrExceptionMessage
        Dim read = Hub(connectionId).ReadClock(written.Result, 1, False).Result
        If Not read.Success Then Return read.FailOrExceptionMessage
        Return $"{read.Result.ClockReference = written.Result} {read.Result.ClockName} {read.Result.StationId}"
    End Function

    ''' <summary>
    ''' Writes a clock holding items with these titles and a default clock assignment set giving it the hour's
    ''' local weekday and hour; answers the set's reference.
    ''' </summary>
    Public Function AssignClock(connectionId As String, hourUtc As Date, ParamArray titles As String()) As Integer
        Dim clock As New Schedule.Clock With {.ClockName = "Breakfast", .StationId = 1}
        clock.ClockItems.AddRange(titles.Select(Function(title) New LogItem With {.ItemTitle = title}))
        Dim clockReference = Hub(connectionId).WriteClock(JObject.FromObject(clock)).Result.Result
        Dim local = hourUtc.ToLocalTime()
        Dim assignmentSet As New ClockAssignmentSet With {.StationId = 1, .SetName = "Week", .IsDefault = True}
        assignmentSet.Assignments.Add(New ClockAssignment With {.DayOfWeek = local.DayOfWeek, .Hour = local.Hour, .ClockReference = clockReference})
        Return Hub(connectionId).WriteClockAssignmentSet(assignmentSet).Result.Result
    End Function

    ''' <summary>The pre-schedule check of the hour; answers "success message".</summary>
    Public Function PreScheduleCheck(connectionId As String, hourUtc As Date) As String
        Dim params As New GaldeLio.MyriadPlayoutCore6.Connections.RES.IScheduleSr.AutoScheduleLogByTaskParams With {.FirstHourUtc = hourUtc, .LastHourUtc = hourUtc}
        Dim result = Hub(connectionId).PreScheduleCheck(params, 1).Result
        Return $"{result.Success} {result.FailOrExceptionMessage}"
    End Function

    ''' <summary>Auto-schedules the hour; answers "success scheduling-result".</summary>
    Public Function AutoSchedule(connectionId As String, hourUtc As Date) As String
        Dim result = Hub(connectionId).AutoScheduleLog(New AutoSchedule.AutoScheduleParams With {.FirstHourUtc = hourUtc, .LastHourUtc = hourUtc}, 1).Result
        Return $"{result.Success} {result.Result?.SchedulingResult} {result.FailOrExceptionMessage}".Trim()
    End Function

    ''' <summary>Auto-schedules the hour by task, as a client sends it, and waits for the task to end; answers its final status, or the refusal.</summary>
    Public Function AutoScheduleByTask(connectionId As String, hourUtc As Date) As String
        Part005Host.DetachTheEnginesTaskListHandlers()
        Dim params As New GaldeLio.MyriadPlayoutCore6.Connections.RES.IScheduleSr.AutoScheduleLogByTaskParams With {.FirstHourUtc = hourUtc, .LastHourUtc = hourUtc}
        Dim started = Hub(connectionId).AutoScheduleLogByTask(JObject.FromObject(params), 1).Result
        If Not started.Success Then Return started.FailOrExceptionMessage
        Return WaitForTask(connectionId, started.Result)
    End Function

    ''' <summary>Serialises a set of another station and imports it; answers "reference station name assignments".</summary>
    Public Function SerialiseAndImportAssignmentSet(connectionId As String, name As String) As String
        Dim assignmentSet As New ClockAssignmentSet With {.SetReference = 5, .StationId = 2, .SetName = name}
        assignmentSet.Assignments.Add(New ClockAssignment With {.DayOfWeek = DayOfWeek.Monday, .Hour = 7, .ClockReference = 3})
        Dim serialization = Hub(connectionId).GetClockAssignmentSetSerialization(assignmentSet).Result
        Dim imported = Hub(connectionId).GetClockAssignmentSetFromSerialization(serialization)
        If Not imported.Success Then Return imported.FailOrExceptionMessage
        Return $"{imported.Result.SetReference} {imported.Result.StationId} {imported.Result.SetName} {imported.Result.Assignments.Count}"
    End Function

    ''' <summary>Converts log items with these titles into a clock; answers the clock's item titles, or the refusal.</summary>
    Public Function ConvertItemsToClock(connectionId As String, ParamArray titles As String()) As String
        Dim items As New LogItems
        items.AddRange(titles.Select(Function(title) New LogItem With {.ItemTitle = title}))
        Dim result = Hub(connectionId).ConvertLogItemsToClock(1, items, False)
        If Not result.Success Then Return result.FailOrExceptionMessage
        Return String.Join(",", result.Result.ClockItems.Select(Function(i) i.ItemTitle))
    End Function

    ''' <summary>Writes a scheduling preset and reads the station's presets; answers "written names".</summary>
    Public Function WriteAndReadPreset(connectionId As String, name As String) As String
        Dim written = Hub(connectionId).WriteSchedulingPreset(1, name, New Scheduling.ScheduleLogSettings)
        Dim read = Hub(connectionId).ReadSchedulingPresets(1)
        If Not read.Success Then Return read.FailOrExceptionMessage
        Return $"{written.Result} {String.Join(",", read.Result.Select(Function(p) p.PresetName))}"
    End Function

    ''' <summary>Writes the presets, deletes the first and reads the station's presets; answers "deleted names".</summary>
    Public Function WriteAndDeletePreset(connectionId As String, deletedName As String, keptName As String) As String
        Hub(connectionId).WriteSchedulingPreset(1, deletedName, New Scheduling.ScheduleLogSettings)
        Hub(connectionId).WriteSchedulingPreset(1, keptName, New Scheduling.ScheduleLogSettings)
        Dim deleted = Hub(connectionId).DeleteSchedulingPreset(1, deletedName)
        Dim read = Hub(connectionId).ReadSchedulingPresets(1)
        Return $"{deleted.Result} {String.Join(",", read.Result.Select(Function(p) p.PresetName))}"
    End Function

    ''' <summary>
    ''' From the session (on station 1) writes a preset for the station, then deletes it; answers "written [the station's
    ''' names] [station 1's names] deleted [the station's names]".
    ''' </summary>
    Public Function WriteAndDeletePresetOfStation(connectionId As String, stationId As Integer, name As String) As String
        Dim names = Function(id As Integer) String.Join(",", Hub(connectionId).ReadSchedulingPresets(id).Result.Select(Function(p) p.PresetName))
        Dim written = Hub(connectionId).WriteSchedulingPreset(stationId, name, New Scheduling.ScheduleLogSettings)
        Dim afterWriting = $"{written.Result} [{names(stationId)}] [{names(1)}]"
        Dim deleted = Hub(connectionId).DeleteSchedulingPreset(stationId, name)
        Return $"{afterWriting} {deleted.Result} [{names(stationId)}]"
    End Function

    ''' <summary>
    ''' Adds an hour of one item of the title (no sequence item) through the hub, asking it to keep the hour's last-modified
    ''' time; answers "Result message | the hour's titles read back".
    ''' </summary>
    Public Function AddHourKeepingLastModified(connectionId As String, hourUtc As Date, title As String) As String
        Dim item As New LogItem With {.ItemTitle = title, .ItemSequence = New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(hourUtc), 100)}
        Dim added = Hub(connectionId).AddLogHour(New GaldeLio.MyriadPlayoutCore6.Connections.RES.AddLogHourParams With {
            .StationId = 1, .HourDateTimeUtc = hourUtc, .InhibitAutoUpdateLastModified = True, .LogItems = New List(Of LogItem) From {item}}).Result
        Return $"{added.Result} {added.FailOrExceptionMessage} | {ReadTitles(connectionId, hourUtc)}"
    End Function

    ''' <summary>Writes a clock as a client sends it; answers the station's clocks as the hub lists them and the enabled clocks it counts.</summary>
    Public Function WriteClockThenListAndCount(connectionId As String, name As String) As String
        Hub(connectionId).WriteClock(JObject.FromObject(New Schedule.Clock With {.ClockName = name, .StationId = 1})).Wait()
        Dim listed = Hub(connectionId).ReadScheduleElements(Schedule.Storage.ScheduleElementTypeEnum.Clock, 1, False).Result
        Dim counts = Hub(connectionId).ReadScheduleCounts().Result
        If Not listed.Success OrElse Not counts.Success Then Return $"{listed.FailOrExceptionMessage} {counts.FailOrExceptionMessage}"
        Return $"{String.Join(",", listed.Result.Select(Function(e) e.ElementName))} | {counts.Result.NumberCurrentlyEnabledClocks}"
    End Function

    ''' <summary>
    ''' Writes two station rules sets through the hub as a client sends them, the first marked default; answers the default
    ''' the hub reads, the one it reads once the hub has set the second as default, and the sets as the hub lists them ("name:default").
    ''' </summary>
    Public Function DefaultRulesRoundTrip(connectionId As String, defaultName As String, otherName As String) As String
        Dim names As New Dictionary(Of Integer, String)
        For Each rules In {New Schedule.Rules.StationRules With {.RulesName = defaultName, .StationId = 1, .IsDefault = True}, New Schedule.Rules.StationRules With {.RulesName = otherName, .StationId = 1}}
            Dim written = Hub(connectionId).WriteStationRulesWithFlags(JObject.FromObject(rules), Nothing).Result
            If Not written.Success Then Return written.FailOrExceptionMessage
            names(written.Result) = rules.RulesName
        Next
        Dim firstDefault = Hub(connectionId).ReadDefaultStationRulesReference(1).Result
        Dim otherReference = names.Single(Function(n) n.Value = otherName).Key
        If Not Hub(connectionId).SetStationRulesAsDefault(1, otherReference).Result.Result Then Return "not set as default"
        Dim secondDefault = Hub(connectionId).ReadDefaultStationRulesReference(1).Result
        Dim listed = Hub(connectionId).ReadStationRulesInformation().Result.Result
        Return $"{If(names.ContainsKey(firstDefault), names(firstDefault), "(none)")} | {If(names.ContainsKey(secondDefault), names(secondDefault), "(none)")} | " &
            String.Join(",", listed.Select(Function(r) $"{r.RulesName}:{r.IsDefault}"))
    End Function

    ''' <summary>
    ''' Writes station rules whose song criteria are a rule item, or else a text builder, sent as a client sends them (a
    ''' value's type named where it is not the declared one); answers True when written, else the reference (0), and the sets
    ''' as the hub lists them.
    ''' </summary>
    Public Function WriteRulesWithCriteria(connectionId As String, name As String, criteriaOfARulesType As Boolean) As String
        Dim rules As New Schedule.Rules.StationRules With {.RulesName = name, .StationId = 1}
        rules.Settings.SongCategoryCriteria = If(criteriaOfARulesType, New Schedule.Rules.AvailableRuleItem With {.RuleNumber = 3, .Name = "Rock"}, CObj(New Text.StringBuilder("Rock")))
        Dim written = Hub(connectionId).WriteStationRulesWithFlags(JObject.FromObject(rules, New Newtonsoft.Json.JsonSerializer With {.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto}), Nothing).Result
        Dim listed = Hub(connectionId).ReadStationRulesInformation().Result.Result
        Return $"{If(written.Result > 0, "True", written.Result.ToString)} | " & String.Join(",", listed.Select(Function(r) $"{r.RulesName}:{r.IsDefault}"))
    End Function

    ''' <summary>
    ''' Writes a live read script as the signed-in session on a station that may be administered remotely, then, with its user
    ''' left without permissions (as when the user's preferences cannot be loaded), writes another and deletes the first; answers
    ''' whether that write succeeded, whether the script was deleted and the scripts' titles read back.
    ''' </summary>
    Public Function ChangeLiveReadScriptsWithoutPermissions(connectionId As String) As String
        Dim connection = RemoteConnectionManager.GetFromSessionId(connectionId)
        connection.CanRemoteAdminister = True
        Dim morning = Hub(connectionId).WriteLiveReadScript(Nothing, "Morning").Result
        connection.MyriadUser.MyriadPermissions = Nothing
        Dim written = Hub(connectionId).WriteLiveReadScript(Nothing, "Evening")
        Dim deleted = Hub(connectionId).DeleteLiveReadScript(morning)
        Return $"{written.Success} {deleted.Result} | {String.Join(",", Hub(connectionId).ReadLiveReadScripts().Result.Select(Function(s) s.Title).OrderBy(Function(t) t))}"
    End Function

    ''' <summary>Writes a media item into the session's database; answers whether the tested-items report of it, and of an id no item has, succeeds.</summary>
    Public Function TestedItemsReportFor(connectionId As String, writtenMediaId As Integer, missingMediaId As Integer) As String
        RemoteConnectionManager.GetFromSessionId(connectionId).MyriadDatabase.Media.WriteItem(New GaldeLio.MyriadMediaEngineCore6.MediaItem With {.MediaId = writtenMediaId, .ItemTitle = "Tested Song"},
                                                                                           MediaItemAdditionalInfoEnum.None, MyriadMedia.WriteMediaItemFlags.None)
        Dim report = Function(mediaId As Integer) Hub(connectionId).ReadItemTestedRejectedItemsReport(New GaldeLio.MyriadPlayoutCore6.Connections.RES.IScheduleSr.ReadItemTestedRejectedItemsReportParams With {
            .ReportType = Reports.ItemTestedItemsReport.ReportTypeEnum.ItemTestedMediaItem, .Reference = mediaId}).Result.Success
        Return $"{report(writtenMediaId)} | {report(missingMediaId)}"
    End Function

    ''' <summary>Reads the song deck shifts; answers the refusal, or the count.</summary>
    Public Function ReadDeckShifts(connectionId As String) As String
        Dim result = Hub(connectionId).ReadDeckShifts(MediaItemTypes.Song, Nothing, Nothing).Result
        Return If(result.Success, result.Result.Count.ToString(), result.FailOrExceptionMessage)
    End Function

    ''' <summary>
    ''' Signs in two sessions with station 1 open, reporting clients 6.0.0 ("newer") and 5.20.0 ("older") through the hub; the
    ''' newer writes into the hour a multi-attribute item and two songs played at rates 1.03, 0.97 and 1.02, trimmed with time
    ''' stretch, stretched only, and trimmed with time stretch; answers their references.
    ''' </summary>
    Public Function WriteStretchedItemsForTwoClients(hourUtc As Date) As Integer()
        For Each session In {("newer", "6.0.0"), ("older", "5.20.0")}
            SignInWithStation1(session.Item1)
            Hub(session.Item1).ReportClientVersion("Myriad Anywhere", session.Item2)
        Next
        Dim sequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(hourUtc)
        Dim stretched = LogItem.AutoTrimModeEnum.On Or LogItem.AutoTrimModeEnum.UseTimeStretch
        Dim items = {(MyriadItemTypes.MultiAttributeItem, 1.03, stretched), (MyriadItemTypes.Song, 0.97, LogItem.AutoTrimModeEnum.UseTimeStretch), (MyriadItemTypes.Song, 1.02, stretched)}
        Return items.Select(Function(item, index) Hub("newer").WriteNewLogItem(1, New LogItem With {.ItemType = item.Item1, .AutoTrimPlayRate = item.Item2,
            .AutoTrimMode = item.Item3, .ItemSequence = New LogItemSequence(sequenceBase, (index + 1) * 100)}).Result).ToArray()
    End Function

    ''' <summary>The items as "type play-rate trim-mode", in order.</summary>
    Private Shared Function Describe(items As IEnumerable(Of LogItem)) As String
        Return String.Join(",", items.Select(Function(i) FormattableString.Invariant($"{i.ItemType} {i.AutoTrimPlayRate} {CInt(i.AutoTrimMode)}")))
    End Function

    ''' <summary>The hour's items as the newer session reads them by sequence.</summary>
    Public Function ReadByTheNewerClient(hourUtc As Date) As String
        Dim hour = HourSequences(hourUtc)
        Return Describe(Hub("newer").ReadLogItemsFromSequence(1, hour.First, hour.Last, LogItemAdditionalInfoEnum.None, "").Result)
    End Function

    ''' <summary>The hour's items as the older session reads them by sequence, then by count: "by-sequence | by-count".</summary>
    Public Function ReadBySequenceAndCountByTheOlderClient(hourUtc As Date) As String
        Dim hour = HourSequences(hourUtc)
        Dim bySequence = Hub("older").ReadLogItemsFromSequence(1, hour.First, hour.Last, LogItemAdditionalInfoEnum.None, "").Result
        Return $"{Describe(bySequence)} | {Describe(Hub("older").ReadLogItemsFromCount(1, hour.First, 3, LogItemAdditionalInfoEnum.None, "").Result)}"
    End Function

    ''' <summary>The items before and after the one with the reference, as the older session reads them.</summary>
    Public Function ReadNeighboursByTheOlderClient(reference As Integer) As String
        Return Describe({Hub("older").ReadLogPreviousItem(1, reference, LogItemAdditionalInfoEnum.None).Result, Hub("older").ReadLogNextItem(1, reference, LogItemAdditionalInfoEnum.None).Result})
    End Function

    ''' <summary>The hour's items as the older session reads them for display.</summary>
    Public Function ReadForDisplayByTheOlderClient(hourUtc As Date) As String
        Dim sequenceBase = CInt(LogItemSequence.GetSequenceBaseFromUtcDateTime(hourUtc))
        Return Describe(Hub("older").ReadDisplayItemsForHoursAsync(1, sequenceBase, sequenceBase, False).Result.Result)
    End Function

    ''' <summary>Reads the coming hour's items; answers "success items".</summary>
    Public Function ReadHourWithoutSession() As String
        Dim hour = HourSequences(Date.UtcNow.AddHours(1))
        Dim result = Hub().ReadLogItemsFromSequence(1, hour.First, hour.Last, LogItemAdditionalInfoEnum.None, "")
        Return $"{result.Success} {result.Result?.Count}"
    End Function

    ''' <summary>Writes a clock as a client sends it; answers its reference (0 when refused).</summary>
    Public Function WriteClockWithoutSession() As Integer
        Return Hub().WriteClock(JObject.FromObject(New Schedule.Clock With {.ClockName = "Breakfast", .StationId = 1})).Result.Result
    End Function

End Class
