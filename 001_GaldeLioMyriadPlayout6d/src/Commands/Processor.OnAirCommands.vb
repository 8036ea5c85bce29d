' Runs on-air commands against one open station and returns each outcome as a PerformResult. The
' first parameter is always the station ID; the verb is parsed case-insensitively. The station
' must resolve to an ID, be open, and have an on-air controller before any branch runs. Getter
' branches read the station's current OCP log items, status or show information and return them as
' JSON or quoted CSV text. Setter branches need Qae state, replace shared state under the station
' info lock, then push it to the station info sync, media engine, billboard file, each external
' connection and the split manager.
Option Explicit On
Option Infer Off
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayout6d.My.Resources
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadPlayoutCore6.Commands.ProcessorBase
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports Newtonsoft.Json


Namespace Commands
Partial Public Class Processor
    Inherits ProcessorBase

    ''' <summary>
    ''' Each return is preceded by an ExitMethod call that pairs with the EnterMethod call at entry.
    ''' Query output goes in the third PerformResult argument, and the message argument stays empty.
    ''' </summary>
    Public Overrides Function HandleOnAirCommand(objectVerb As String, parametersArray() As String) As PerformResult

        EnterMethod()

        ' The verb is checked before the station, so a blank verb fails with FailedVerbMissing
        ' even when the station ID is also bad.
        If String.IsNullOrWhiteSpace(objectVerb) Then
            ExitMethod("failed, no Verb")
            Return New PerformResult(PerformResult.ResultEnum.FailedVerbMissing, CommandResources.NoVerbText)
        End If

        ' The TryParse result is ignored. An unparsable verb leaves verbCode at the enum's zero
        ' value, and the Select below treats it as whichever case matches zero, or Case Else.
        ' Numeric strings also parse, and undefined numbers fall to Case Else.
        Dim verbCode As OnAirCommandTypeEnum = Nothing
        [Enum].TryParse(objectVerb, True, verbCode)

        ' A missing or empty parameter array passes an empty station ID. A negative result is
        ' then rejected below.
        Dim stationId As Integer = GetStationId(If(parametersArray Is Nothing OrElse parametersArray.Length = 0, "", parametersArray(0)), True)

        If stationId < 0 Then
            ExitMethod("failed, no station ID or station not open")
            Return New PerformResult(PerformResult.ResultEnum.FailedParameterInvalid, CommandResources.StationIdNotValidOrStationNotOpenText)
        End If

        Dim station As ActiveStationInfo = Nothing

        ' A valid ID is not enough; the station must also be present in ActiveStations.
        If Not My.Application.ActiveStations.TryGetValue(stationId, station) Then
            ExitMethod("failed, station not open")
            Return New PerformResult(PerformResult.ResultEnum.FailedParameterInvalid, DatabaseResources.StationNotOpenText)
        End If

        ' The null-conditional also covers a Nothing value stored against the ID in the
        ' dictionary.
        If station?.OnAir Is Nothing Then
            ExitMethod("failed, station does not have OnAir Controller")
            Return New PerformResult(PerformResult.ResultEnum.FailedParameterInvalid, CommandResources.StationDoesNotHaveOnairControllerText)
        End If

        Dim onAir As OnAirControl = station.OnAir

        Select Case verbCode

            Case OnAirCommandTypeEnum.Request
                ' The controller's Boolean answer maps directly to CommandSuccess or FailedToRun.
                Dim result As Boolean = onAir.RequestOnAirControl(OnAirControl.RequestReasonEnum.Manual, True)
                ExitMethod("result: " & result.ToString)
                Return New PerformResult(If(result, PerformResult.ResultEnum.CommandSuccess, PerformResult.ResultEnum.FailedToRun))

            Case OnAirCommandTypeEnum.Release
                ' No outcome is read from the release call, so this branch reports success
                ' whenever the call returns without throwing.
                onAir.ReleaseOnAirControl(OnAirControl.ReleaseReasonEnum.Manual, True)
                Dim result As Boolean = True
                ExitMethod("result: " & result.ToString)
                Return New PerformResult(If(result, PerformResult.ResultEnum.CommandSuccess, PerformResult.ResultEnum.FailedToRun))

            Case OnAirCommandTypeEnum.GetStatus
                ' Returns the name of the controller's current Status enum value as plain text.
                Dim result As String = onAir.Status.ToString
                ExitMethod("result: " & result.ToString)
                Return New PerformResult(PerformResult.ResultEnum.CommandSuccess, "", result)

            Case OnAirCommandTypeEnum.GetOcp
                ' Missing station info or a Nothing item list is reported as success with an empty
                ' result string, not as an error.
                Dim stationInfo As StationCurrentInformation = MyriadConnectionBase.GetStationCurrentInfo(stationId)
                Dim currentLogItems As List(Of LogItem) = stationInfo?.GetCurrentOcpLogItems(True)

                If currentLogItems IsNot Nothing Then
                    Try
                        Dim resultList As New List(Of SimpleNowPlayingItem)

                        ' Each LogItem is reduced to a SimpleNowPlayingItem, so this verb returns
                        ' the simplified shape, while GetOcpLogItems serialises full LogItems.
                        For Each ocp As LogItem In currentLogItems
                            resultList.Add(New SimpleNowPlayingItem(ocp))
                        Next

                        Dim result As String = JsonConvert.SerializeObject(resultList)

                        ExitMethod("result: " & result)
                        Return New PerformResult(PerformResult.ResultEnum.CommandSuccess, "", result)

                    Catch ex As Exception
                        ' Errors from converting items or from serialising both end up here as
                        ' FailedToRun, with the exception message included.
                        ExitMethod("Failed to serialize")
                        Return New PerformResult(PerformResult.ResultEnum.FailedToRun, String.Format(CommandResources.FailedToSerializeResultsColonText, ex.Message))
                    End Try
                Else
                    ExitMethod("result: (No current items)")
                    Return New PerformResult(PerformResult.ResultEnum.CommandSuccess, "", "")
                End If

            Case OnAirCommandTypeEnum.SetOcp
                ' Needs the station ID plus a JSON array of SimpleNowPlayingItem in the second
                ' parameter, for example ("3", "[{...},{...}]").
                If parametersArray Is Nothing OrElse parametersArray.Length < 2 Then
                    ExitMethod("failed, no parameters")
                    Return New PerformResult(PerformResult.ResultEnum.FailedParameterMissing, CommandResources.NoParametersRequireStationidJsonstringText)
                End If

                Dim stationInfo As StationCurrentInformation = MyriadConnectionBase.GetStationCurrentInfo(stationId)

                ' If station info or Qae state is missing, control falls through to the "station
                ' cannot be found" result, even though the station is open.
                If stationInfo IsNot Nothing Then
                    If station?.Qae?.QaeState IsNot Nothing Then

                        Try
                            ' JSON "null" deserialises to Nothing and is handled in the Else
                            ' branch. Malformed JSON throws and is reported by the Catch.
                            Dim resultsList As List(Of SimpleNowPlayingItem) = JsonConvert.DeserializeObject(Of List(Of SimpleNowPlayingItem))(parametersArray(1))

                            If resultsList IsNot Nothing Then
                                With station
                                    Dim newLogItems As New List(Of LogItem)

                                    For Each newItem As SimpleNowPlayingItem In resultsList
                                        Dim logItem As LogItem = Nothing

                                        ' A positive MediaId starts from the log item built by the
                                        ' station's log for that media. Otherwise, or if that
                                        ' lookup returns Nothing, a blank LogItem is used.
                                        ' FillLogItem then overlays the posted fields.
                                        If newItem.MediaId > 0 Then logItem = .MyriadLog.GetNewLogItemFromMediaId(newItem.MediaId)
                                        If logItem Is Nothing Then logItem = New LogItem
                                        newItem.FillLogItem(logItem)

                                        newLogItems.Add(logItem)
                                    Next

                                    ' Only the first item gets the current UTC time. Posting "[]"
                                    ' clears the current list and still pushes the empty result
                                    ' everywhere.
                                    If newLogItems.Count > 0 Then newLogItems.First.EstimatedStartDateTimeUtc = DateTime.UtcNow  'Force new item to be current.

                                    ' Clear and add happen inside one lock, so readers that take
                                    ' the same lock never see a half-replaced list.
                                    SyncLock stationInfo.CurrentOcpLogItemsLock
                                        stationInfo.CurrentOcpLogItems.Clear()
                                        stationInfo.CurrentOcpLogItems.AddItems(newLogItems)
                                    End SyncLock

                                    ' The flags here are (True, False); after a show change below
                                    ' the same call uses (False, True).
                                    MyriadConnectionBase.SynchroniseStationCurrentInfo(stationId, True, False, Nothing)

                                    ' The media engine receives the list read back from station
                                    ' info, not the raw posted items.
                                    .MediaEngine?.RemoteMediaEngineClient?.SetNowPlayingAsync(JsonConvert.SerializeObject(stationInfo.GetCurrentOcpLogItems(True)))

                                    ' The billboard file is written from a new list copied from
                                    ' the posted items.
                                    .MyriadLog.WriteBillboardFileAsync(newLogItems.ToList)

                                    ' Nothing entries are skipped. These sends, like the others
                                    ' here, are not awaited, so success returns without waiting
                                    ' for them.
                                    For Each connection As MyriadConnectionBase In .ExternalConnections
                                        If connection IsNot Nothing Then
                                            connection.SendCurrentAndNextLogItemsAsync()
                                        End If
                                    Next

                                    .SplitManager?.SendCurrentAndNextLogItemsAsync()

                                    ExitMethod($"result: {newLogItems.Count} items")
                                    Return New PerformResult(PerformResult.ResultEnum.CommandSuccess)
                                End With
                            Else
                                ExitMethod("Failed, json deserialized to empty object")
                                Return New PerformResult(PerformResult.ResultEnum.FailedToRun, CommandResources.FailedJsonDeserializedToEmptyObjectText)
                            End If

                        Catch ex As Exception
                            ExitMethod("Failed to deserialize json")
                            Return New PerformResult(PerformResult.ResultEnum.FailedToRun, String.Format(CommandResources.FailedToDeserializeJsonColonText, ex.Message))
                        End Try
                    End If
                End If

                ' Reached only when station info or Qae state is missing; parse and deserialise
                ' failures return earlier.
                ExitMethod("result: (station not found)")
                Return New PerformResult(PerformResult.ResultEnum.FailedParameterInvalid, CommandResources.StationCannotBeFoundText)

            Case OnAirCommandTypeEnum.GetNowPlaying
                'Legacy version of returning just the top log item.
                Dim stationInfo As StationCurrentInformation = MyriadConnectionBase.GetStationCurrentInfo(stationId)
                ' With no current item, a blank LogItem is used so the CSV below is still
                ' produced.
                Dim topItem As LogItem = stationInfo?.GetCurrentOcpLogItems(True)?.FirstOrDefault
                If topItem Is Nothing Then topItem = New LogItem

                Try
                    ' Double quotes are removed so a value cannot end its quoted field early.
                    ' Commas inside the quotes are kept.
                    Dim itemTitle As String = If(topItem.ItemTitle, "").Replace(oldValue:=ControlChars.Quote, newValue:="")
                    Dim artistName As String = If(topItem.Artists?.FirstOrDefault?.ArtistName, "").Replace(oldValue:=ControlChars.Quote, newValue:="")

                    ' For example, MediaId 42, title Say "Hi" and artist Nobody give 42,"Say
                    ' Hi","Nobody", followed by the item type name.
                    Dim result As String = $"{topItem.MediaId.ToInvariantString()},{ControlChars.Quote}{itemTitle}{ControlChars.Quote},{ControlChars.Quote}{artistName}{ControlChars.Quote},{topItem.ItemType.ToString}"

                    ExitMethod("result: " & result)
                    Return New PerformResult(PerformResult.ResultEnum.CommandSuccess, "", result)

                Catch ex As Exception
                    ExitMethod("Failed to serialize")
                    Return New PerformResult(PerformResult.ResultEnum.FailedToRun, String.Format(CommandResources.FailedToSerializeResultsColonText, ex.Message))
                End Try

            Case OnAirCommandTypeEnum.SetNowPlaying
                'Legacy version of Setting the now playing feed.
                If parametersArray Is Nothing OrElse parametersArray.Length < 5 Then
                    ExitMethod("failed, no parameters")
                    Return New PerformResult(PerformResult.ResultEnum.FailedParameterMissing, CommandResources.NoParametersRequireStationidMediaidItemtitleArtistnameItemtypeText)
                End If

                Dim stationInfo As StationCurrentInformation = MyriadConnectionBase.GetStationCurrentInfo(stationId)

                If stationInfo IsNot Nothing Then
                    If station?.Qae?.QaeState IsNot Nothing Then

                        Try
                            'stationid,mediaid,itemtitle,artistname,itemtype

                            Dim mediaId As Integer = CInt(Val(parametersArray(1)))
                            Dim itemTitle As String = parametersArray(2)
                            Dim artistName As String = parametersArray(3)
                            Dim itemTypeStr As String = parametersArray(4)
                            Dim itemType As MyriadItemTypes = Nothing
                            ' A failed parse leaves itemType at zero, which the check further down
                            ' treats as "keep the log item's own type".
                            [Enum].TryParse(itemTypeStr, True, itemType)

                            With station
                                Dim mainLogItem As LogItem = Nothing

                                ' Same as SetOcp: start from the item for a positive media ID when
                                ' one is found, otherwise from a blank LogItem.
                                If mediaId > 0 Then mainLogItem = .MyriadLog.GetNewLogItemFromMediaId(mediaId)
                                If mainLogItem Is Nothing Then mainLogItem = New LogItem

                                mainLogItem.EstimatedStartDateTimeUtc = DateTime.UtcNow 'Make it current

                                ' An empty title keeps the title the item already has, whether
                                ' from the media lookup or blank.
                                If itemTitle > "" Then mainLogItem.ItemTitle = itemTitle

                                If artistName > "" Then
                                    ' A supplied artist replaces every existing artist with this
                                    ' single one.
                                    mainLogItem.Artists.Clear()
                                    mainLogItem.AddArtist(0, artistName)
                                End If

                                If itemType <> Nothing Then mainLogItem.ItemType = itemType

                                SyncLock stationInfo.CurrentOcpLogItemsLock
                                    ' Only the first slot is replaced and the remaining current
                                    ' items are kept, whereas SetOcp replaces the whole list.
                                    If stationInfo.CurrentOcpLogItems.Count = 0 Then
                                        stationInfo.CurrentOcpLogItems.Add(mainLogItem)
                                    Else
                                        stationInfo.CurrentOcpLogItems(0) = mainLogItem
                                    End If
                                End SyncLock

                                MyriadConnectionBase.SynchroniseStationCurrentInfo(stationId, True, False, Nothing)

                                .MediaEngine?.RemoteMediaEngineClient?.SetNowPlayingAsync(JsonConvert.SerializeObject(stationInfo.GetCurrentOcpLogItems(True)))

                                ' Here the billboard file is written from the list read back from
                                ' station info, which still includes the kept later items.
                                .MyriadLog.WriteBillboardFileAsync(stationInfo.GetCurrentOcpLogItems(True))

                                For Each connection As MyriadConnectionBase In .ExternalConnections
                                    connection.SendCurrentAndNextLogItemsAsync()
                                Next

                                .SplitManager?.SendCurrentAndNextLogItemsAsync()

                                ExitMethod()
                                Return New PerformResult(PerformResult.ResultEnum.CommandSuccess)
                            End With

                        Catch ex As Exception
                            ExitMethod("Failed to process new Now Playing string")
                            Return New PerformResult(PerformResult.ResultEnum.FailedToRun, String.Format(CommandResources.FailedToProcessNewNowPlayingStringColonText, ex.Message))
                        End Try
                    End If
                End If

                ' Reached only when station info or Qae state is missing.
                ExitMethod("result: (station not found)")
                Return New PerformResult(PerformResult.ResultEnum.FailedParameterInvalid, CommandResources.StationCannotBeFoundText)

            Case OnAirCommandTypeEnum.GetOcpLogItems
                ' Returns the full LogItem objects as JSON. Missing station info gives success
                ' with an empty string.
                Dim stationInfo As StationCurrentInformation = MyriadConnectionBase.GetStationCurrentInfo(stationId)
                Dim currentLogItems As List(Of LogItem) = stationInfo?.GetCurrentOcpLogItems(True)

                If currentLogItems IsNot Nothing Then
                    Try
                        Dim result As String = JsonConvert.SerializeObject(currentLogItems)

                        ExitMethod("result: " & result)
                        Return New PerformResult(PerformResult.ResultEnum.CommandSuccess, "", result)
                    Catch ex As Exception
                        ExitMethod("Failed to serialize")
                        Return New PerformResult(PerformResult.ResultEnum.FailedToRun, String.Format(CommandResources.FailedToSerializeResultsColonText, ex.Message))
                    End Try
                Else
                    ExitMethod("result: (No current items)")
                    Return New PerformResult(PerformResult.ResultEnum.CommandSuccess, "", "")
                End If

            Case OnAirCommandTypeEnum.GetShowInfo
                ' Returns the station's ShowInformation object as JSON. Missing station info is
                ' also reported as success with an empty string.
                Dim stationInfo As StationCurrentInformation = MyriadConnectionBase.GetStationCurrentInfo(stationId)

                If stationInfo IsNot Nothing Then
                    Try
                        Dim result As String = JsonConvert.SerializeObject(stationInfo.ShowInformation)

                        ExitMethod("result: " & result)
                        Return New PerformResult(PerformResult.ResultEnum.CommandSuccess, "", result)
                    Catch ex As Exception
                        ExitMethod("Failed to serialize")
                        Return New PerformResult(PerformResult.ResultEnum.FailedToRun, String.Format(CommandResources.FailedToSerializeResultsColonText, ex.Message))
                    End Try
                Else
                    ExitMethod("result: (No current items)")
                    Return New PerformResult(PerformResult.ResultEnum.CommandSuccess, "", "")
                End If

            Case OnAirCommandTypeEnum.SetShowInfo
                ' Needs the station ID plus a JSON ShowInformation object in the second parameter.
                If parametersArray Is Nothing OrElse parametersArray.Length < 2 Then
                    ExitMethod("failed, no parameters")
                    Return New PerformResult(PerformResult.ResultEnum.FailedParameterMissing, CommandResources.NoParametersRequireStationidJsonstringText)
                End If

                Dim stationInfo As StationCurrentInformation = MyriadConnectionBase.GetStationCurrentInfo(stationId)

                If stationInfo IsNot Nothing Then
                    If station?.Qae?.QaeState IsNot Nothing Then

                        Try
                            ' JSON "null" gives Nothing and is handled in the Else branch.
                            ' Malformed JSON is reported by the Catch.
                            Dim shows As NowPlaying.ShowInformation = JsonConvert.DeserializeObject(Of NowPlaying.ShowInformation)(parametersArray(1))

                            If shows IsNot Nothing Then
                                With station
                                    With .Qae.QaeState
                                        ' Both QaeState and station info receive the same four
                                        ' fields, including Nothing values from the JSON, so
                                        ' missing fields clear the stored ones.
                                        .CurrentHourShowReference = shows.Reference
                                        .CurrentHourShowName = shows.ShowName
                                        .CurrentHourShowTitle = shows.ShowTitle
                                        .CurrentHourShowPresenters = shows.ShowPresenters
                                    End With

                                    stationInfo.ShowInformation.Reference = shows.Reference
                                    stationInfo.ShowInformation.ShowName = shows.ShowName
                                    stationInfo.ShowInformation.ShowTitle = shows.ShowTitle
                                    stationInfo.ShowInformation.ShowPresenters = shows.ShowPresenters

                                    ' The user fields are stored only in station info, and only
                                    ' when non-empty, so omitting them keeps the previous user.
                                    If shows.UserLoginName > "" Then stationInfo.ShowInformation.UserLoginName = shows.UserLoginName
                                    If shows.UserFullName > "" Then stationInfo.ShowInformation.UserFullName = shows.UserFullName

                                    ' Show changes synchronise with flags (False, True), the
                                    ' reverse of the log-item setters.
                                    MyriadConnectionBase.SynchroniseStationCurrentInfo(stationId, False, True, Nothing)

                                    ' ExternalConnections is null-checked here; the OCP setters
                                    ' iterate it directly.
                                    If .ExternalConnections IsNot Nothing Then
                                        For Each connection As MyriadConnectionBase In .ExternalConnections
                                            connection.SendCurrentShowInfoAsync()
                                        Next
                                    End If

                                    ' The split manager is optional. As with the connections
                                    ' above, its send is not awaited before success returns.
                                    .SplitManager?.SendCurrentShowInfoAsync()
                                End With

                                ExitMethod($"result: '{shows.ShowName}' '{shows.Reference}'")
                                Return New PerformResult(PerformResult.ResultEnum.CommandSuccess)
                            Else
                                ExitMethod("Failed, json deserialized to empty object")
                                Return New PerformResult(PerformResult.ResultEnum.FailedToRun, CommandResources.FailedJsonDeserializedToEmptyObjectText)
                            End If

                        Catch ex As Exception
                            ExitMethod("Failed to deserialize json")
                            Return New PerformResult(PerformResult.ResultEnum.FailedToRun, String.Format(CommandResources.FailedToDeserializeJsonColonText, ex.Message))
                        End Try
                    End If
                End If

                ExitMethod("result: (station not found)")
                Return New PerformResult(PerformResult.ResultEnum.FailedParameterInvalid, CommandResources.StationCannotBeFoundText)

            Case OnAirCommandTypeEnum.EnableInfoStreams
                'Enable (turns on) sending CurrentAndNext Now Playing information streams to Billboards (for each Connection)
                onAir.IsSendingInformationUpdatesEnabled = True
                ' Only the flag is changed here. Nothing is sent from this branch.
                ExitMethod("Enabled Now Playing information")
                Return New PerformResult(PerformResult.ResultEnum.CommandSuccess)

            Case OnAirCommandTypeEnum.DisableInfoStreams
                ' Turns the flag off again. No queued or in-flight sends are touched here.
                onAir.IsSendingInformationUpdatesEnabled = False
                ExitMethod("Disabled Now Playing information")
                Return New PerformResult(PerformResult.ResultEnum.CommandSuccess)

            Case Else
                ' Also reached by verbs that failed to parse, unless the enum's zero value matches
                ' a case above. The original verb text is echoed in the message.
                ExitMethod("failed, unknown command")
                Return New PerformResult(PerformResult.ResultEnum.FailedVerbInvalid, String.Format(CommandResources.InvalidVerbColonText, objectVerb))

        End Select

    End Function

End Class
End Namespace
