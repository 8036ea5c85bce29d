' Exposes a station's playout log over Web API, with endpoints to read log items, display items
' and hour start information, to delete an hour and to add or replace an hour. Every action
' follows the same path: log entry with EnterMethod2, bump a per-action counter on the shared
' metrics instance, validate the sequence range and station id, then fetch the station's shared
' playout log from RemoteEditEngine.Current.InternalMyriadDatabase and call into it. The two write
' actions also resolve the calling user from the claims identity and check edit permission for the
' target hour before changing anything. Failures come back as ObjectResult or BooleanResult values
' carrying a message rather than as HTTP errors, and the write actions turn exceptions into
' failure results through ReportError.
Imports System.Threading
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6

Namespace Connections.Api

    ''' <summary>
    ''' Because Web API builds a new controller for each request, per-request instances carry no
    ''' metrics; counters go through the static SharedInstance instead, which is the only instance
    ''' that creates an ObjectWatcher.
    ''' </summary>
    Public Class LogController
        Inherits ApiController

        'metrics tracking for the shared instance
        Friend SharedMetrics As GaldeLio.Common6.Metrics.ObjectWatcher

#Region "shared instance"

        ' use a shared instance 
        Private Shared ReadOnly SharedInstance As New LogController(True)

        ''' <summary>
        ''' Parameterless constructor used for request instances; SharedMetrics stays Nothing here,
        ''' so actions must use SharedInstance.SharedMetrics and never Me.SharedMetrics.
        ''' </summary>
        Public Sub New()
            ' Do nothing.
        End Sub

        ''' <summary>
        ''' constructor for the shared instance
        ''' </summary>
        Public Sub New(isSharedInstance As Boolean)
            ' Only the shared instance, built with True by the SharedInstance field initialiser,
            ' gets a metrics watcher; passing False leaves SharedMetrics Nothing, just like the
            ' parameterless constructor.
            If isSharedInstance Then
                SharedMetrics = New GaldeLio.Common6.Metrics.ObjectWatcher(Me, True, True)
            End If
        End Sub


#End Region

#Region "Reading"

        ''' <summary>
        ''' Returns log item between startSequenceBase and endSequenceBase for the given station Id
        ''' </summary>
        ''' <param name="stationId"></param>
        ''' <param name="startSequenceBase"></param>
        ''' <param name="endSequenceBase"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <HttpGet()>
        <Authorize()>
        <MyriadDatabaseCore6.Connections.AuthorizeByApiKey(needsWritePermission:=False, allowAccessViaUserToken:=True)>
        <HttpActionResponseEnumAsString()>
        Public Function ReadItems(stationId As Integer, startSequenceBase As Integer, endSequenceBase As Integer, additionalInfo As MyriadCore6.LogItemAdditionalInfoEnum) As ObjectResult(Of MyriadDatabaseCore6.LogItems)

            ' Each action declares its own trace level so that its EnterMethod2 and ExitMethod2
            ' calls use the same setting.
            Const ForceConsoleDebugMode = DebugMode.Trace

            EnterMethod2(ForceConsoleDebugMode, "")

            ' Counts calls under the "RESTCount" group, keyed by action name, so each endpoint has
            ' its own tally on the one shared watcher.
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "ReadItems")

            ' The start is checked before the end is defaulted, so zero or a negative start is
            ' rejected even when the end is 0.
            If startSequenceBase <= 0 Then
                ExitMethod2(ForceConsoleDebugMode, "No start sequence")
                Return New ObjectResult(Of MyriadDatabaseCore6.LogItems)(Nothing, "Invalid startSequenceBase")
            End If

            ' An end of 0 means a single hour; for example start 100 and end 0 becomes the range
            ' 100 to 100.
            If endSequenceBase = 0 Then
                endSequenceBase = startSequenceBase
            End If

            ' Runs after the defaulting step, so only an explicit non-zero end below the start is
            ' rejected; start 100 with end 50 fails, while start 100 with end 0 passes.
            If startSequenceBase > endSequenceBase Then
                ExitMethod2(ForceConsoleDebugMode, "start was greater than the end")
                Return New ObjectResult(Of MyriadDatabaseCore6.LogItems)(Nothing, "startSequenceBase is greater than endSequenceBase")
            End If

            ' Station id 0 is accepted; only negative ids are refused here, and a missing station
            ' is caught by the playout log lookup below.
            If stationId < 0 Then
                ExitMethod2(ForceConsoleDebugMode, "Invalid stationId")
                Return New ObjectResult(Of MyriadDatabaseCore6.LogItems)(Nothing, "Invalid stationId")
            End If

            ' The lookup returns Nothing when the station or its log cannot be found, and that
            ' case is reported as "Station/log not found" rather than thrown.
            Dim playoutLog = RemoteEditEngine.Current.InternalMyriadDatabase.GetSharedPlayoutLog(stationId, True)
            If playoutLog Is Nothing Then
                ExitMethod2(ForceConsoleDebugMode, "Station/Log not found")
                Return New ObjectResult(Of MyriadDatabaseCore6.LogItems)(Nothing, "Station/log not found")
            End If

            'perform the read
            Dim result As MyriadDatabaseCore6.LogItems = playoutLog.ReadItems(New MyriadDatabaseCore6.LogItemSequence(startSequenceBase, 0), New MyriadDatabaseCore6.LogItemSequence(endSequenceBase, MyriadDatabaseCore6.MyriadLog.SequenceLastHourIndex()), additionalInfo, Nothing, False)
            ' The read above spans from index 0 of the start hour to SequenceLastHourIndex of the
            ' end hour, so whole hours are covered inclusively. If it yields Nothing, the action
            ' returns Nothing itself rather than an ObjectResult with a message.
            If result Is Nothing Then
                ExitMethod2(ForceConsoleDebugMode, "result: no items found")
                Return Nothing
            End If

            ExitMethod2(ForceConsoleDebugMode, $"result: number items:{result.Count.ToString}")

            ' The success path wraps the LogItems with no message; each failure path above passes
            ' Nothing with a text message.
            Return New ObjectResult(Of MyriadDatabaseCore6.LogItems)(result)

        End Function

#End Region

#Region "Deleting"

        ''' <summary>
        ''' Delete an existing hour from a Log
        ''' </summary>
        ''' <param name="stationId">The station ID to read</param>
        ''' <param name="hourSequenceBase">The base number for the Hour to delete - this is the  number of hours since 1st jan 1970</param>
        ''' <returns></returns>
        <HttpPost()>
        <Authorize()>
        <MyriadDatabaseCore6.Connections.AuthorizeByApiKey(needsWritePermission:=True, allowAccessViaUserToken:=True)>
        Public Async Function DeleteHour(stationId As Integer, hourSequenceBase As Integer, forceDelete As Boolean) As Task(Of BooleanResult)

            ' Same validation and lookup pattern as the read actions, but wrapped in Try so any
            ' exception becomes a failed BooleanResult instead of an HTTP error.
            Const ForceConsoleDebugMode = DebugMode.Trace

            EnterMethod2(ForceConsoleDebugMode, "")

            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "DeleteHour")

            Try

                ' Checked before the UTC conversion on the next step runs, so that conversion only
                ' ever sees a positive hour base.
                If hourSequenceBase <= 0 Then
                    ExitMethod2(ForceConsoleDebugMode, "No start sequence")
                    Return New BooleanResult(False, "Invalid hourSequenceBase")
                End If

                ' The hour's UTC start time is needed by the permission check, the log message and
                ' DeleteHourAsync, so it is computed once here before the station id check.
                Dim hourDateTimeUtc = MyriadDatabaseCore6.LogItemSequence.GetUtcDateTimeFromSequenceBase(hourSequenceBase)

                If stationId < 0 Then
                    ExitMethod2(ForceConsoleDebugMode, "Invalid stationId")
                    Return New BooleanResult(False, "Invalid stationId")
                End If

                ' This database reference supplies DatabaseName for the permission check below.
                Dim myriadDatabase = RemoteEditEngine.Current.InternalMyriadDatabase

                'if the user is set and not the system account, then check the can edit this station permissions
                Dim reqUser As MyriadDatabaseCore6.MyriadUser = Nothing
                ' reqUser stays Nothing when the identity is not a ClaimsIdentity, and in that
                ' case it is passed to DeleteHourAsync as Nothing.
                Dim claimsIdentity = TryCast(Me.User.Identity, Security.Claims.ClaimsIdentity)
                If claimsIdentity IsNot Nothing Then
                    ' The null-conditional chain gives Nothing if no validated user info or user
                    ' is found, and the next check turns that into a not-authenticated failure.
                    reqUser = MyriadDatabaseCore6.Connections.AuthorizedOpenApiConnections.GetValidatedUserInfo(claimsIdentity)?.User?.GetAsMyriadUser

                    ' This early return does not call ExitMethod2, unlike the other exits in this
                    ' action.
                    If reqUser Is Nothing Then
                        Return New BooleanResult With {.FailMessage = Localisation.My.Resources.GeneralResources.UserNotAuthenticatedText}
                    End If

                    'if the system account, then do not do the checks
                    If Not reqUser.IsSystemAccount Then

                        'does the user have the permissions to edit the hour?
                        If MyriadPlayoutCore6.PlayoutCoreShared.CanEditHourResult(reqUser, myriadDatabase.DatabaseName, stationId, False, hourDateTimeUtc, True) <> MyriadPlayoutCore6.PlayoutCoreShared.CanEditHourResultEnum.CanEdit Then
                            ' On a refused permission, a UserActionRequired entry is written to
                            ' the shared application log with the hour in local short format
                            ' ("g"), and the caller gets a separate message with the hour in long
                            ' form.
                            RemoteEditEngine.Current.SharedLogging.Add(
                                    MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.UserActionRequired,
                                    String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.UserNoPermissionToRemoveHourFromLogValueText, hourDateTimeUtc.ToLocalTime.ToString("g")))

                            'fail the request
                            ExitMethod2(ForceConsoleDebugMode, "User does not have can permission to edit the scheduled hour")
                            Return New BooleanResult(False, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.UserNoPermissionsToEditTheScheduledHourValueText, ModGeneral.ToLongDateTimeString(hourDateTimeUtc)))
                        End If

                    End If

                End If

                ' The log is fetched only after the permission check, so a caller without rights
                ' to the hour gets the permission failure even if the station has no log.
                Dim playoutLog = RemoteEditEngine.Current.InternalMyriadDatabase.GetSharedPlayoutLog(stationId, True)
                If playoutLog Is Nothing Then
                    ExitMethod2(ForceConsoleDebugMode, "Station/Log not found")
                    Return New BooleanResult(False, "Station/log not found")
                End If

                ' The hour start item is used to confirm that the hour exists and to read its
                ' edited flags.
                Dim hourStartItem = playoutLog.ReadHourStartItem(hourSequenceBase, True)
                If hourStartItem Is Nothing Then
                    ExitMethod2(ForceConsoleDebugMode, $"Hour not found in Log '{hourSequenceBase}'")
                    Return New BooleanResult With {.FailMessage = "Hour not found"}
                End If

                'do not delete if the hour has been edited unless the user has selected to do so
                If forceDelete = False Then
                    ' An hour counts as edited if either IsEdited or IsSegEdited is set; such
                    ' hours are deleted only when forceDelete is True, otherwise the request fails
                    ' with no change.
                    If hourStartItem.IsEdited OrElse hourStartItem.IsSegEdited Then
                        ExitMethod2(ForceConsoleDebugMode, $"Hour has been edited '{hourSequenceBase}'")
                        Return New BooleanResult With {.FailMessage = "Hour has been edited so cannot be deleted"}
                    End If
                End If

                'set delete to success/not-success
                Dim result = Await playoutLog.DeleteHourAsync(hourDateTimeUtc, reqUser, MyriadDatabaseCore6.MyriadLog.DeleteHoursParams.DeleteHoursReasonEnum.UserDeleted, True)
                ' The result mirrors the Boolean from DeleteHourAsync, which runs with reason
                ' UserDeleted and the resolved user (Nothing when no claims identity was present).
                ExitMethod2(ForceConsoleDebugMode, $"result: {result.ToString()}")
                Return New BooleanResult(result)

            Catch ex As Exception
                ' ReportError builds the message that is both traced and returned, and the
                ' exception itself goes back inside the BooleanResult.
                Dim errMsg As String = ReportError($"deleting the Log Hour {hourSequenceBase}", ex, True, False)
                ExitMethod2(ForceConsoleDebugMode, errMsg)
                Return New BooleanResult(errMsg, ex)
            End Try

        End Function

#End Region

#Region "display only items"

        ''' <summary>
        ''' Returns log display items between startSequenceBase and endSequenceBase for the given station Id
        ''' </summary>
        ''' <param name="stationId"></param>
        ''' <param name="startSequenceBase">The base number for the first Hour - this is the number of hours since 1st jan 1970</param>
        ''' <param name="endSequenceBase">The base number for the last Hour - this is the number of hours since 1st jan 1970</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <HttpGet()>
        <Authorize()>
        <MyriadDatabaseCore6.Connections.AuthorizeByApiKey(needsWritePermission:=False, allowAccessViaUserToken:=True)>
        <HttpActionResponseEnumAsString()>
        Public Async Function ReadDisplayItems(stationId As Integer, startSequenceBase As Integer, endSequenceBase As Integer) As Task(Of ObjectResult(Of MyriadDatabaseCore6.LogItems))

            ' Same validation as ReadItems: start must be positive, an end of 0 means the start
            ' hour, and start must not exceed end.
            Const ForceConsoleDebugMode = DebugMode.Trace

            EnterMethod2(ForceConsoleDebugMode, "")

            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "ReadDisplayItems")

            If startSequenceBase <= 0 Then
                ExitMethod2(ForceConsoleDebugMode, "No start sequence")
                Return New ObjectResult(Of MyriadDatabaseCore6.LogItems)(Nothing, "Invalid startSequenceBase")
            End If

            If endSequenceBase = 0 Then
                endSequenceBase = startSequenceBase
            End If

            If startSequenceBase > endSequenceBase Then
                ExitMethod2(ForceConsoleDebugMode, "start was greater than the end")
                Return New ObjectResult(Of MyriadDatabaseCore6.LogItems)(Nothing, "startSequenceBase is greater than endSequenceBase")
            End If

            If stationId < 0 Then
                ExitMethod2(ForceConsoleDebugMode, "Invalid stationId")
                Return New ObjectResult(Of MyriadDatabaseCore6.LogItems)(Nothing, "Invalid stationId")
            End If

            ' Shared playout log lookup; Nothing means the station or its log is missing.
            Dim playoutLog = RemoteEditEngine.Current.InternalMyriadDatabase.GetSharedPlayoutLog(stationId, True)
            If playoutLog Is Nothing Then
                ExitMethod2(ForceConsoleDebugMode, "Station/Log not found")
                Return New ObjectResult(Of MyriadDatabaseCore6.LogItems)(Nothing, "Station/log not found")
            End If

            'perform the read
            Dim tmpResult As List(Of MyriadDatabaseCore6.LogItem) = Await playoutLog.ReadDisplayItemsForHoursAsync(startSequenceBase, endSequenceBase,
                                                                                                                   False,
                                                                                                                   MyriadDatabaseCore6.ReadDisplayItemsInfoEnum.NoInfoItems,
                                                                                                                   CancellationToken.None,
                                                                                                                   True)

            ' The display read takes the hour bases directly, with NoInfoItems and
            ' CancellationToken.None, so a client disconnect does not stop it. A Nothing list
            ' makes the action return Nothing rather than a messaged result.
            If tmpResult Is Nothing Then
                ExitMethod2(ForceConsoleDebugMode, "result: no items found")
                Return Nothing
            End If

            ExitMethod2(ForceConsoleDebugMode, $"result: number items:{tmpResult.Count.ToString}")
            ' The List(Of LogItem) from the display read is wrapped in a new LogItems so the
            ' response type matches ReadItems.
            Return New ObjectResult(Of MyriadDatabaseCore6.LogItems)(New MyriadDatabaseCore6.LogItems(tmpResult))

        End Function

#End Region

#Region "ReadHourInformation"

        ''' <summary>
        ''' Returns hour start items between startSequenceBase and endSequenceBase for the given station Id
        ''' </summary>
        ''' <param name="stationId"></param>
        ''' <param name="startSequenceBase"></param>
        ''' <param name="endSequenceBase"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <HttpGet()>
        <Authorize()>
        <MyriadDatabaseCore6.Connections.AuthorizeByApiKey(needsWritePermission:=False, allowAccessViaUserToken:=True)>
        <HttpActionResponseEnumAsString()>
        Public Async Function ReadHourInformation(stationId As Integer, startSequenceBase As Integer, endSequenceBase As Integer) As Task(Of ObjectResult(Of List(Of MyriadDatabaseCore6.ILog.HourStartItem)))

            ' Validation and lookup match ReadItems, but this action returns only the hour start
            ' items for the range.
            Const ForceConsoleDebugMode = DebugMode.Trace

            EnterMethod2(ForceConsoleDebugMode, "")

            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "ReadHourInformation")

            ' With start 100 and end 0, the end becomes 100 and one hour's start information is
            ' read.
            If startSequenceBase <= 0 Then
                ExitMethod2(ForceConsoleDebugMode, "No start sequence")
                Return New ObjectResult(Of List(Of MyriadDatabaseCore6.ILog.HourStartItem))(Nothing, "Invalid startSequenceBase")
            End If

            If endSequenceBase = 0 Then
                endSequenceBase = startSequenceBase
            End If

            If startSequenceBase > endSequenceBase Then
                ExitMethod2(ForceConsoleDebugMode, "start was greater than the end")
                Return New ObjectResult(Of List(Of MyriadDatabaseCore6.ILog.HourStartItem))(Nothing, "startSequenceBase is greater than endSequenceBase")
            End If

            If stationId < 0 Then
                ExitMethod2(ForceConsoleDebugMode, "Invalid stationId")
                Return New ObjectResult(Of List(Of MyriadDatabaseCore6.ILog.HourStartItem))(Nothing, "Invalid stationId")
            End If

            ' Shared playout log lookup; a missing station or log returns a message instead of
            ' throwing.
            Dim playoutLog = RemoteEditEngine.Current.InternalMyriadDatabase.GetSharedPlayoutLog(stationId, True)
            If playoutLog Is Nothing Then
                ExitMethod2(ForceConsoleDebugMode, "Station/Log not found")
                Return New ObjectResult(Of List(Of MyriadDatabaseCore6.ILog.HourStartItem))(Nothing, "Station/log not found")
            End If

            'perform the read
            Dim result As List(Of MyriadDatabaseCore6.ILog.HourStartItem) = Await playoutLog.ReadHourStartItemsAsync(MyriadDatabaseCore6.LogItemSequence.GetUtcDateTimeFromSequenceBase(startSequenceBase),
                                                                                                                     MyriadDatabaseCore6.LogItemSequence.GetUtcDateTimeFromSequenceBase(endSequenceBase),
                                                                                                                     CancellationToken.None,
                                                                                                                     True)

            ' Unlike the display read, both hour bases are converted to UTC date times before
            ' calling ReadHourStartItemsAsync; a Nothing result makes the action return Nothing.
            If result Is Nothing Then
                ExitMethod2(ForceConsoleDebugMode, "result: no items found")
                Return Nothing
            End If

            ExitMethod2(ForceConsoleDebugMode, $"result: number items:{result.Count.ToString}")
            Return New ObjectResult(Of List(Of MyriadDatabaseCore6.ILog.HourStartItem))(result)

        End Function

#End Region


#Region "AddHour"

        ''' <summary>
        ''' Selects how AddHour treats an hour that already exists in the log; the existing hour is
        ''' read once and each mode decides from that single read whether to go on.
        ''' </summary>
        Enum AddHourOverrideModeEnum
            ''' <summary>
            ''' Only add the hour to the Log if it doesn't already exist - this is the default and recommend setting
            ''' </summary>
            NoOverwrite = 0
            ''' <summary>
            ''' Add the hour to the Log, overwriting an existing hour when the hour has not yet been edited
            ''' </summary>
            SafeOverwrite = 1
            ''' <summary>
            ''' Add the hour to the Log, overwriting any existing hour
            ''' </summary>
            ForceOverwrite = 2
        End Enum

        ''' <summary>
        ''' Adds the hour data to the Log
        ''' </summary>
        ''' <param name="stationId">The station ID</param>
        ''' <param name="hourSequenceBase">The base number for the Hour to add - this is the  number of hours since 1st jan 1970</param>
        ''' <param name="overwriteMode">How to handle an existing hour in the log</param>
        ''' <param name="items">The hour items to add</param>
        ''' <returns></returns>
        <HttpPost()>
        <Authorize()>
        <MyriadDatabaseCore6.Connections.AuthorizeByApiKey(needsWritePermission:=True, allowAccessViaUserToken:=True)>
        Public Async Function AddHour(stationId As Integer,
                                      hourSequenceBase As Integer,
                                      overwriteMode As AddHourOverrideModeEnum,
                                      <FromBody()> items As MyriadDatabaseCore6.LogItems) As Task(Of BooleanResult)

            ' Same Try pattern as DeleteHour, with a Finally block that also traces an exit.
            Const ForceConsoleDebugMode = DebugMode.Trace
            EnterMethod2(ForceConsoleDebugMode, "")

            ' Counted under "AddHour" on the shared metrics watcher, whatever the outcome.
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "AddHour")

            Try

                ' A non-positive hour base is rejected before the UTC conversion below runs.
                If hourSequenceBase <= 0 Then
                    ExitMethod2(ForceConsoleDebugMode, "No start sequence")
                    Return New BooleanResult(False, "Invalid hourSequenceBase")
                End If

                ' The UTC hour start drives the permission check, the current-hour test in
                ' SafeOverwrite, the synthesised hour start item, the delete and the add.
                Dim hourDateTimeUtc = MyriadDatabaseCore6.LogItemSequence.GetUtcDateTimeFromSequenceBase(hourSequenceBase)

                If stationId < 0 Then
                    ExitMethod2(ForceConsoleDebugMode, "Invalid stationId")
                    Return New BooleanResult(False, "Invalid stationId")
                End If

                ' When body binding yields no items, the raw body string stored in the request's
                ' "RawBody" property is deserialised with Newtonsoft as a fallback.
                If items Is Nothing Then
                    If Me.Request.Properties.ContainsKey("RawBody") Then
                        Dim bodyData As String = TryCast(Me.Request.Properties("RawBody"), String)
                        ' A missing, non-string or empty raw body leaves items as Nothing and
                        ' falls through to the failure below.
                        If Not String.IsNullOrEmpty(bodyData) Then
                            'the get sections has some odd input - so allow for it here
                            items = Newtonsoft.Json.JsonConvert.DeserializeObject(Of MyriadDatabaseCore6.LogItems)(bodyData)
                        End If
                    End If

                    ' At this point items may still be Nothing if the body was absent or
                    ' deserialised to nothing; the request then fails with the data-lost message
                    ' and the log is untouched.
                    If items Is Nothing Then
                        ExitMethod2(ForceConsoleDebugMode, "The request could not be processed as the data was lost during processing")
                        Return New BooleanResult() With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RequestCouldNotBeProcessedAsDataWasLostDuringProcessingText}
                    End If
                End If

                ' Used both for DatabaseName in the permission check and for resolving title and
                ' artist ids later.
                Dim myriadDatabase = RemoteEditEngine.Current.InternalMyriadDatabase

                'if the user is set and not the system account, then check the can edit this station permissions
                Dim reqUser As MyriadDatabaseCore6.MyriadUser = Nothing
                ' Same user resolution as DeleteHour: non-system users need CanEdit for this hour,
                ' system accounts skip the check, and with no claims identity reqUser stays
                ' Nothing.
                Dim claimsIdentity = TryCast(Me.User.Identity, Security.Claims.ClaimsIdentity)
                If claimsIdentity IsNot Nothing Then
                    reqUser = MyriadDatabaseCore6.Connections.AuthorizedOpenApiConnections.GetValidatedUserInfo(claimsIdentity)?.User?.GetAsMyriadUser

                    If reqUser Is Nothing Then
                        Return New BooleanResult With {.FailMessage = Localisation.My.Resources.GeneralResources.UserNotAuthenticatedText}
                    End If

                    'if the system account, then do not do the checks
                    If Not reqUser.IsSystemAccount Then

                        'does the user have the permissions to edit the hour?
                        If MyriadPlayoutCore6.PlayoutCoreShared.CanEditHourResult(reqUser, myriadDatabase.DatabaseName, stationId, False, hourDateTimeUtc, True) <> MyriadPlayoutCore6.PlayoutCoreShared.CanEditHourResultEnum.CanEdit Then
                            ' A refused permission is logged to the shared application log, with
                            ' the same resource text DeleteHour uses, before the failure is
                            ' returned.
                            RemoteEditEngine.Current.SharedLogging.Add(
                                    MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.UserActionRequired,
                                    String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.UserNoPermissionToRemoveHourFromLogValueText, hourDateTimeUtc.ToLocalTime.ToString("g")))

                            'fail the request
                            ExitMethod2(ForceConsoleDebugMode, "User does not have can permission to edit the scheduled hour")
                            Return New BooleanResult(False, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.UserNoPermissionsToEditTheScheduledHourValueText, ModGeneral.ToLongDateTimeString(hourDateTimeUtc)))
                        End If

                    End If

                End If

                ' The log lookup follows the permission check, so a caller without rights gets the
                ' permission failure first.
                Dim playoutLog = RemoteEditEngine.Current.InternalMyriadDatabase.GetSharedPlayoutLog(stationId, True)
                If playoutLog Is Nothing Then
                    ExitMethod2(ForceConsoleDebugMode, "Station/Log not found")
                    Return New BooleanResult(False, "Station/log not found")
                End If

                ' Nothing here means the hour does not exist yet; every mode then goes on to add
                ' it without a delete.
                Dim existingHourStartItem = playoutLog.ReadHourStartItem(hourSequenceBase, True)

                'first decide whether or not to continue
                Select Case overwriteMode

                    ' NoOverwrite fails as soon as the hour exists, whatever its edited state.
                    Case AddHourOverrideModeEnum.NoOverwrite
                        If existingHourStartItem IsNot Nothing Then
                            ExitMethod2(ForceConsoleDebugMode, $"Hour already exists in Log '{hourSequenceBase}'")
                            Return New BooleanResult With {.FailMessage = "Hour already exists"}
                        End If

                    ' SafeOverwrite refuses an existing hour that is edited (IsEdited or
                    ' IsSegEdited) or that is the current UTC hour; an hour that does not exist
                    ' yet passes straight through.
                    Case AddHourOverrideModeEnum.SafeOverwrite
                        If existingHourStartItem IsNot Nothing Then
                            If existingHourStartItem.IsEdited OrElse existingHourStartItem.IsSegEdited Then
                                ExitMethod2(ForceConsoleDebugMode, $"Hour has been edited '{hourSequenceBase}'")
                                Return New BooleanResult With {.FailMessage = "Hour has been edited so cannot be overwritten in SafeOverwrite mode"}
                            End If

                            'do not overwrite the current hour if OnAir
                            If ModGeneral.IsSameHour(hourDateTimeUtc, DateTime.UtcNow) Then
                                'do not overwrite the current hour
                                ExitMethod2(ForceConsoleDebugMode, $"Hour is the current hour '{hourSequenceBase}'")
                                Return New BooleanResult With {.FailMessage = "Cannot overwrite the current hour in SafeOverwrite mode"}
                            End If
                        End If

                    ' ForceOverwrite replaces any existing hour, edited or current.
                    Case AddHourOverrideModeEnum.ForceOverwrite
                        'nothing to do

                End Select

                'check that the hour start item exists
                Dim itemsContainHourStart = items.Where(Function(i) i.ItemType = MyriadCore6.MyriadItemTypes.HourStart).ToList
                ' Exactly one HourStart item is needed, and it must come first; the count chooses
                ' between synthesising one, checking its position, and rejecting the request.
                Select Case itemsContainHourStart.Count
                    ' With no HourStart, a default one is built for this hour, with the current
                    ' UTC time as created and modified stamps, PreRecordedMusic mode and show name
                    ' "Remote Hour", and is converted to a LogItem.
                    Case 0
                        'add a hour start item
                        Dim hourStartItem As MyriadDatabaseCore6.LogItem = New MyriadDatabaseCore6.ILog.HourStartItem() With {
                            .CreatedDateTime = DateTime.UtcNow,
                            .LastModifiedDateTime = DateTime.UtcNow,
                            .HourStartDateTimeUtc = hourDateTimeUtc,
                            .HourMode = MyriadDatabaseCore6.DbCoreShared.QaeModeEnum.PreRecordedMusic,
                            .ShowName = "Remote Hour"
                        }.GetAsLogItem(Of MyriadDatabaseCore6.LogItem)

                        'append the hour start
                        items.Insert(0, hourStartItem)
                        ' The new item is also added to itemsContainHourStart so that the flag
                        ' clearing after the delete can reach it through Item(0).
                        itemsContainHourStart.Add(hourStartItem)


                    ' A single HourStart must sit at index 0; for example [Song, HourStart, Song]
                    ' has a count of 1 but an index of 1 and is rejected.
                    Case 1
                        'all is OK as we will resolve the hour start flags after the write
                        If items.IndexOf(itemsContainHourStart.Item(0)) <> 0 Then
                            ExitMethod2(ForceConsoleDebugMode, "The HourStart item must be the first item in the list")
                            Return New BooleanResult With {.FailMessage = "The HourStart item must be the first item in the list"}
                        End If

                    ' Two or more HourStart items are rejected before anything in the log changes.
                    Case Else
                        ExitMethod2(ForceConsoleDebugMode, $"There must be exactly one HourStart item in the items list, found {itemsContainHourStart.Count}")
                        Return New BooleanResult With {.FailMessage = "There must be exactly one HourStart item in the items list"}

                End Select

                'resolve the title and artist ids
                Await myriadDatabase.ResolveLogItemsTitleAndArtistIdsAsync(items)

                'delete the existing hour
                If existingHourStartItem IsNot Nothing Then

                    ' The title and artist ids were resolved before this point, so an error there
                    ' ends the request before the existing hour is removed; the delete is tagged
                    ' UserReplaced.
                    Dim hourDeleted = Await playoutLog.DeleteHourAsync(hourDateTimeUtc, reqUser, MyriadDatabaseCore6.MyriadLog.DeleteHoursParams.DeleteHoursReasonEnum.UserReplaced, True)
                    ' If the existing hour cannot be removed, the action returns without adding,
                    ' so the log keeps its old hour.
                    If Not hourDeleted Then
                        ExitMethod2(ForceConsoleDebugMode, $"Failed to delete existing hour '{hourSequenceBase}'")
                        Return New BooleanResult() With {.FailMessage = "Failed to delete existing hour"}
                    End If

                End If

                'remove the user entered preflag, if set
                itemsContainHourStart.Item(0).ItemFlags = itemsContainHourStart.Item(0).ItemFlags And Not MyriadDatabaseCore6.LogItemFlagsEnum.IsUserEnteredPreFlag

                'add the new hour
                Dim result As Boolean = playoutLog.AddHour(hourDateTimeUtc, items, True, Nothing, True, True)

                ' Before the add, the hour start item had only its IsUserEnteredPreFlag bit
                ' cleared with And Not, leaving its other flags as they were. The result then
                ' mirrors the Boolean returned by playoutLog.AddHour.
                ExitMethod2(ForceConsoleDebugMode, $"result: {result.ToString}")
                Return New BooleanResult(result)

            Catch ex As Exception
                ' The message from ReportError is returned together with the exception in the
                ' BooleanResult.
                Dim errMsg As String = ReportError($"adding the Log Hour {hourSequenceBase}", ex, True, False)
                ExitMethod2(ForceConsoleDebugMode, errMsg)
                Return New BooleanResult(errMsg, ex)
            Finally
                ' The Finally block runs on every exit from the Try, including each early return
                ' and the Catch path.
                ExitMethod2(ForceConsoleDebugMode, "")
            End Try

        End Function

#End Region

    End Class

End Namespace
