' Runs one text splits command against an open station's split manager and reports the outcome as
' a PerformResult. Checks happen in a fixed order before any action: the verb must be present, the
' parameter array must exist, the first parameter must resolve to an open station, that station
' must have a split manager, and the manager must hold network control. Only after all of these
' does the verb choose a case, so an unknown verb sent to a bad station reports the station error
' rather than the verb error. Each case checks its own parameter count, calls one manager method,
' and maps that method's Boolean result to CommandOk or CommandFailed.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6

Namespace Commands
Partial Public Class Processor
    Inherits ProcessorBase


    ''' <summary>
    ''' parametersArray(0) is always the station ID; parametersArray(1), when a case needs it, is
    ''' either a split group number or a break date/time. Each early exit pairs a Debug.ExitMethod
    ''' with its Return, so the trace log shows why the command stopped.
    ''' </summary>
    Public Overrides Async Function HandleSplitsCommandAsync(ByVal objectVerb As String, ByVal parametersArray() As String) As Task(Of PerformResult)
        Debug.EnterMethod(NameOf(HandleSplitsCommandAsync))
        If String.IsNullOrWhiteSpace(objectVerb) Then
            Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "failed, no Verb")
            Return New PerformResult(PerformResult.ResultEnum.VerbMissing, My.Resources.CommandResources.NoVerbText)
        End If

        ' check it is a valid command
        Dim action As SplitsCommandTypeEnum = SplitsCommandTypeEnum.none
        ' The verb is matched ignoring case, so "PlaySplitGroup" and "playsplitgroup" select the
        ' same case. Enum.TryParse also accepts numeric strings, so a verb such as "3" becomes
        ' whatever value 3 is, and an undefined number falls through to Case Else.
        System.Enum.TryParse(objectVerb, True, action) 'returns 0 (none) if not recognised

        ' This null check must come before the Count and index reads below. From here on the array
        ' is known to be non-Nothing.
        If parametersArray Is Nothing Then
            Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "failed, not enough params")
            Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, My.Resources.CommandResources.ParametersRequiredStationIdText)
        End If

        ' get the station ID
        Dim stationId As Integer = GetStationId(If(parametersArray.Count = 0, "", parametersArray(0)), True)
        ' An empty array passes an empty string to GetStationId, so a missing ID is rejected by
        ' the same negative-result branch as an ID that is invalid or for a station that is not
        ' open.
        If stationId < 0 Then
            Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "failed, no station ID or station not open")
            Return New PerformResult(PerformResult.ResultEnum.StationIdMissing, My.Resources.CommandResources.StationIdNotValidOrStationNotOpenText)
        End If

        ' get the Station
        Dim station As ActiveStationInfo = Nothing
        ' A station ID that GetStationId accepted can still be missing from ActiveStations. That
        ' case is reported as station-not-open instead of throwing.
        If My.Application.ActiveStations.TryGetValue(stationId, station) = False Then
            Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "failed, station not open")
            Return New PerformResult(PerformResult.ResultEnum.StationIdMissing, My.Resources.DatabaseResources.StationNotOpenText)
        End If

        ' check the station has a SplitsManager
        If station?.SplitManager Is Nothing Then
            ' The null-conditional also covers a Nothing value stored under the key, which is
            ' reported the same way as a station with no split manager.
            Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "failed, station does not have a Network Controller")
            Return New PerformResult(PerformResult.ResultEnum.CommandFailed, My.Resources.CommandResources.SplitStationDoesNotHaveNetworkControllerText)
        End If
        ' From this point splitManager is non-Nothing, and every case below works on this one
        ' instance.
        Dim splitManager = station.SplitManager

        ' check the splits manager has control of the Myriad Network
        If splitManager.IsConnected = False Then
            ' Every verb requires network control, including the dump verbs, so a disconnected
            ' manager rejects all of them here.
            Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "failed, does not have control of Myriad Network")
            Return New PerformResult(PerformResult.ResultEnum.CommandFailed, My.Resources.CommandResources.SplitDoesNotHaveControlMyriadNetworkText)
        End If

        ' The checks above only guarantee the station ID. Each case therefore re-checks the
        ' parameter count it needs: two when a group or break is named, one otherwise.
        Select Case action


            Case SplitsCommandTypeEnum.playsplitGroup
                If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                    Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, My.Resources.CommandResources.ParametersRequiredStationIdGroupIdText)
                End If
                ' Val reads only the leading number, so "12abc" gives 12 and "abc" gives 0. A
                ' non-numeric group is therefore sent as group 0 rather than rejected. CInt rounds
                ' half to even, so "2.5" becomes 2 and "3.5" becomes 4. The action time is stamped
                ' in UTC.
                Dim eventargs As New SplitGroupActionEventArgs(-1, SplitActionEventArgsBase.ActionTypeEnum.Play, CInt(Val(parametersArray(1))), 0, DateTime.UtcNow)
                Dim result = Await splitManager.PlaySplitGroupAsync(eventargs)
                Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "result: " & result.ToString)
                ' A True result from the manager maps to CommandOk and False maps to
                ' CommandFailed. No detail text is attached either way.
                Return New PerformResult(If(result, PerformResult.ResultEnum.CommandOk, PerformResult.ResultEnum.CommandFailed))

            Case SplitsCommandTypeEnum.cuesplitGroup
                If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                    Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, My.Resources.CommandResources.ParametersRequiredStationIdGroupIdText)
                End If
                ' This builds the same arguments as the play case, but with the Cue action type
                ' and sent to CueSplitGroupAsync.
                Dim eventargs As New SplitGroupActionEventArgs(-1, SplitActionEventArgsBase.ActionTypeEnum.Cue, CInt(Val(parametersArray(1))), 0, DateTime.UtcNow)
                Dim result = Await splitManager.CueSplitGroupAsync(eventargs)
                Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "result: " & result.ToString)
                Return New PerformResult(If(result, PerformResult.ResultEnum.CommandOk, PerformResult.ResultEnum.CommandFailed))

            Case SplitsCommandTypeEnum.dumpsplitGroup
                If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                    Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, My.Resources.CommandResources.ParametersRequiredStationIdGroupIdText)
                End If
                ' This builds the same arguments as the play case, but with the Dump action type
                ' and sent to DumpSplitGroupAsync.
                Dim eventargs As New SplitGroupActionEventArgs(-1, SplitActionEventArgsBase.ActionTypeEnum.Dump, CInt(Val(parametersArray(1))), 0, DateTime.UtcNow)
                Dim result = Await splitManager.DumpSplitGroupAsync(eventargs)
                Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "result: " & result.ToString)
                Return New PerformResult(If(result, PerformResult.ResultEnum.CommandOk, PerformResult.ResultEnum.CommandFailed))

            Case SplitsCommandTypeEnum.dumpsplitGroups
                ' Only the station ID is required. Any extra parameters are ignored.
                If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
                    Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, My.Resources.CommandResources.ParametersRequiredStationIdText)
                End If
                Dim result = Await splitManager.DumpAllSplitGroupsAsync()
                Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "result: " & result.ToString)
                Return New PerformResult(If(result, PerformResult.ResultEnum.CommandOk, PerformResult.ResultEnum.CommandFailed))

            Case SplitsCommandTypeEnum.playcurrentsplitBreak
                If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
                    Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, My.Resources.CommandResources.ParametersRequiredStationIdText)
                End If
                ' GetCurrentBreak is called on the SplitManager type, so a station whose manager
                ' is some other implementation gets the not-compatible result instead.
                If TypeOf station.SplitManager Is SplitManager Then
                    Dim myMan = CType(station.SplitManager, SplitManager)
                    Dim dt As Date = myMan.GetCurrentBreak()
                    ' For a Date, Nothing is the default value, 00:00 on 1 January 0001. That is
                    ' the value checked here to mean there is no current advert break.
                    If dt = Nothing Then
                        Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "failed, no current valid advert break")
                        Return New PerformResult(PerformResult.ResultEnum.StationIdMissing, My.Resources.CommandResources.SplitNoCurrentValidAdvertBreakText)
                    End If
                    ' Unspecified times are marked as local so that ToUniversalTime shifts them
                    ' from local time; values already marked Utc pass through unchanged. For
                    ' example, a local 14:00 in a UTC+1 zone is sent as 13:00 UTC.
                    If dt.Kind = DateTimeKind.Unspecified Then
                        dt = DateTime.SpecifyKind(dt, DateTimeKind.Local)
                    End If
                    Dim result = Await myMan.PlaySplitBreakAsync(dt.ToUniversalTime, 0)
                    Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "result: " & result.ToString)
                    Return New PerformResult(If(result, PerformResult.ResultEnum.CommandOk, PerformResult.ResultEnum.CommandFailed))

                Else
                    Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "failed, not SplitManager")
                    ' The failure code is StationIdMissing, even though the text explains the
                    ' manager type is not compatible.
                    Return New PerformResult(PerformResult.ResultEnum.StationIdMissing, My.Resources.CommandResources.SplitNotCompatibleWithNetworkSeText)
                End If

            Case SplitsCommandTypeEnum.playsplitBreak
                If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                    Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, My.Resources.CommandResources.SplitParametersRequiredStationIdBreakDatetimeText)
                End If
                ' The second parameter is the break date/time. A parse that yields the default
                ' Date is treated as invalid input, not as a real break at that instant.
                Dim dt As Date = ModGeneral.ParseDate((parametersArray(1)))
                If dt = Nothing Then
                    Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.StationIdMissing, My.Resources.CommandResources.SplitDateTimeNotValidText)
                End If
                If dt.Kind = DateTimeKind.Unspecified Then
                    dt = DateTime.SpecifyKind(dt, DateTimeKind.Local)
                End If
                ' Unlike the current-break case, this calls through the station's manager
                ' reference, so any manager type can play a named break.
                Dim result = Await splitManager.PlaySplitBreakAsync(dt.ToUniversalTime, 0)
                Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "result: " & result.ToString)
                Return New PerformResult(If(result, PerformResult.ResultEnum.CommandOk, PerformResult.ResultEnum.CommandFailed))

            Case SplitsCommandTypeEnum.cuesplitBreak
                If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                    Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, My.Resources.CommandResources.SplitParametersRequiredStationIdBreakDatetimeText)
                End If
                ' The break is chosen and converted the same way as in the play case, then sent to
                ' CueSplitBreakAsync.
                Dim dt As Date = ModGeneral.ParseDate((parametersArray(1)))
                If dt = Nothing Then
                    Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.StationIdMissing, My.Resources.CommandResources.SplitDateTimeNotValidText)
                End If
                If dt.Kind = DateTimeKind.Unspecified Then
                    dt = DateTime.SpecifyKind(dt, DateTimeKind.Local)
                End If
                Dim result = Await splitManager.CueSplitBreakAsync(dt.ToUniversalTime, 0)
                Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "result: " & result.ToString)
                Return New PerformResult(If(result, PerformResult.ResultEnum.CommandOk, PerformResult.ResultEnum.CommandFailed))

            Case SplitsCommandTypeEnum.dumpallsplitBreaks
                ' Only the station ID is checked; the call clears every split break on this
                ' station's manager.
                If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
                    Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, My.Resources.CommandResources.ParametersRequiredStationIdText)
                End If
                Dim result = Await splitManager.DumpAllSplitBreaksAsync()
                Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "result: " & result.ToString)
                Return New PerformResult(If(result, PerformResult.ResultEnum.CommandOk, PerformResult.ResultEnum.CommandFailed))

            Case SplitsCommandTypeEnum.dumpsplitBreak
                If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                    Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "failed, not enough params")
                    ' The missing-parameter text here asks for a break date, while the play and
                    ' cue cases use a break date/time message.
                    Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, My.Resources.CommandResources.ParametersRequiredStationIdBreakDateText)
                End If
                Dim dt As Date = ModGeneral.ParseDate(parametersArray(1))
                If dt = Nothing Then
                    Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.StationIdMissing, My.Resources.CommandResources.SplitDateTimeNotValidText)
                End If
                ' Unspecified kind is made local before conversion, so the break sent to
                ' DumpSplitBreakAsync matches the UTC value the play and cue cases would send for
                ' the same input.
                If dt.Kind = DateTimeKind.Unspecified Then
                    dt = DateTime.SpecifyKind(dt, DateTimeKind.Local)
                End If
                Dim result = Await splitManager.DumpSplitBreakAsync(dt.ToUniversalTime(), 0)
                Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "result: " & result.ToString)
                Return New PerformResult(If(result, PerformResult.ResultEnum.CommandOk, PerformResult.ResultEnum.CommandFailed))

            Case Else
                    ' This also catches "none", which is what an unrecognised verb parses to. The
                    ' reply formats the verb exactly as the caller sent it, not the parsed enum
                    ' value.
                    Debug.ExitMethod(NameOf(HandleSplitsCommandAsync), "failed, unknown command")
                    Return New PerformResult(PerformResult.ResultEnum.CommandUnrecognised, String.Format(My.Resources.CommandResources.InvalidVerbColonText, objectVerb))
        End Select

    End Function

End Class
End Namespace
