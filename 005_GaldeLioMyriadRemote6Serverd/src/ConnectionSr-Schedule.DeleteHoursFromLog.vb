' Removes a range of scheduled hours from a station's playout log on behalf of a remote SignalR
' client. The caller's remote connection is found from the SignalR connection id, and the method
' then checks for an open database, the remote schedule-management feature, a login and mass-edit
' permission. It also checks that every hour in the range is editable before anything is deleted.
' While the delete runs, the progress tracker's events are wired to handlers and the client is
' asked to show a progress display keyed by callbackId, which the Finally block releases. Every
' outcome comes back as a BooleanResult rather than a thrown exception.
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.Station
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IScheduleSr

    ''' <summary>
    ''' callbackId is passed unchanged to the client's progress display calls, so the client can
    ''' match the display to this request.
    ''' </summary>
    Public Async Function DeleteHoursFromLog(params As IScheduleSr.DeleteHoursParams, callbackId As Integer) As Task(Of Common6.BooleanResult) Implements IScheduleSr.DeleteHoursFromLog
        BRDebug.EnterMethod()

        ' This check runs before the Try, so a missing params object returns without looking up
        ' the connection.
        If params Is Nothing Then
            BRDebug.ExitMethod("No params supplied")
            Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoParamsSuppliedText)
        End If
        Try
            ' An exception from the connection lookup, or from any step before the inner Try,
            ' lands in the outer Catch and is returned as a failed result.
            With RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
                .UpdateMessageReceivedDate()

                If .MyriadDatabase Is Nothing Then
                    BRDebug.Append("No DB open")
                    Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoDatabaseOpenedText)
                End If

                ' A Nothing StationId in params falls back to the connection's own station.
                Dim importStationId = If(params.StationId, .StationId)

                If Not (.CanRemoteManageSchedule) Then
                    BRDebug.Append("Does not have Manage Schedule feature")
                    Return New BooleanResult(False, MyriadRemote6.Core.My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
                End If
                ' The null-conditional chain treats a missing user, permission set or log
                ' permission as not logged in. It also guarantees that the dereference on the next
                ' check cannot hit Nothing.
                If .MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                    BRDebug.Append("Not logged in")
                    Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotLoggedInText)
                End If

                If Not .MyriadUser.MyriadPermissions.Log.CanMassEditLogRemotely Then
                    BRDebug.Append("Doesn't have CanMassEditLogRemotely permissions")
                    Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DontHavetPermissionsToMassEditLogRemotelyRemovingAdsFromBreaksText)
                End If

                ' With no playout client, the hour checks run as not on air.
                Dim amOnAir = .PlayoutRemoteManagerClient IsNot Nothing AndAlso .PlayoutRemoteManagerClient.IsOnAirController
                Dim hour As Date = params.FirstHourUtc
                ' Both ends of the range are included, stepping one hour at a time. For example,
                ' 10:00 to 12:00 UTC checks 10:00, 11:00 and 12:00. If LastHourUtc is earlier than
                ' FirstHourUtc, nothing is checked.
                While hour <= params.LastHourUtc
                    ' The first hour that is not Editable aborts the whole request before any
                    ' deletion starts.
                    If PlayoutCoreShared.CanEditHourResult(.MyriadUser, .MyriadDatabase?.DatabaseName, importStationId, amOnAir, hour, True) <> PlayoutCoreShared.CanEditHourResultEnum.Editable Then
                        .AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.UserNoPermissionToRemoveHourFromLogValueText, hour.ToLocalTime.ToString("g")), AppLogItemStruct.SourceTypeEnum.Database, RemoteLogging.LoggingLevelEnum.Normal)
                        BRDebug.ExitMethod("User does not have can permission to edit the scheduled hour")
                        Return New BooleanResult(False, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.UserNoPermissionsToEditTheScheduledHourValueText, hour.ToLongDateTimeString))
                    End If

                    hour = hour.AddHours(1)
                End While

                ' The hub context lets the method push calls to the client's session outside the
                ' normal hub reply.
                Dim progressHubContext = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()

                'create the progress tracker & callback
                Dim progressEventHandler As New ProgressClass.CurrentActionCaptionChangedEventEventHandler(AddressOf ProgressTrackerCurrentActionCaptionChanged)
                ' The delegates are kept in variables because RemoveHandler in the Finally block
                ' must be given the same instances.
                Dim actionAddedHandler As New ProgressClass.ActionAddedEventHandler(AddressOf ProgressTrackerActionAdded)
                Dim actionItemPropertyChangedEventHandler As New ProgressClassTracker.ProgressActionItemPropertyChangedEventHandler(AddressOf ProgressTrackerPropertyChanged)
                Dim progressClassTracker As New ProgressClassTracker With {.MultiLine = True, .ShowSuccess = True}
                ' A range within one hour shows its local time. Otherwise the caption shows the
                ' rounded hour difference, so 10:00 to 12:00 displays 2.
                progressClassTracker.MultiLineCaption = String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RemovingHoursFromLog01Text, If(params.FirstHourUtc.IsSameHour(params.LastHourUtc), params.FirstHourUtc.ToLocalTime.ToString, Math.Round((params.LastHourUtc - params.FirstHourUtc).TotalHours, 0)), Localisation.My.Resources.DateTimeResources.HoursText)

                ' Handlers are attached only when a hub context exists, and the Finally block
                ' repeats the same condition when detaching them.
                If progressHubContext IsNot Nothing Then
                    With progressClassTracker
                        AddHandler .CurrentActionCaptionChangedEvent, progressEventHandler
                        AddHandler .ActionAdded, actionAddedHandler
                        AddHandler .ProgressActionItemPropertyChanged, actionItemPropertyChangedEventHandler
                    End With

                    progressHubContext?.Clients?.Client(.SessionId).ProgressRequestDisplay(callbackId, progressClassTracker)
                End If

                ' The delete reads the acting user from params.
                params.CurrentUser = .MyriadUser

                Dim result As Boolean
                Try
                    Dim playoutLog = GetPlayoutLog(importStationId)
                    ' Silent reporting leaves progress to the tracker that was wired up above.
                    result = Await playoutLog.DeleteHoursAsync(params, MyriadLog.ImportLogReportingEnum.Silent, progressClassTracker)

                    'display a log of the change
                    .AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DeletedHoursFromLogValueToValueSuccessText, params.FirstHourUtc.ToLocalTime.ToString("g"), params.LastHourUtc.ToLocalTime.ToString("g"), result), AppLogItemStruct.SourceTypeEnum.Database, RemoteLogging.LoggingLevelEnum.Normal)

                    'update the last replication date
                    If .IsReplicationClient Then
                        ' Only replication clients record the time of this schedule change.
                        playoutLog.StationSettings?.SetLastScheduledLogReplicationDate(Date.UtcNow)
                    End If

                    BRDebug.Append("Result: " & result)
                    Return New BooleanResult(result)
                Catch ex As Exception
                    BRDebug.ReportError("couldn't delete the hours from the scheduled log", ex, True)
                    ' The exception travels back to the client inside the result instead of
                    ' propagating.
                    Return New BooleanResult(False, ex)
                Finally
                    'close the progress dialog
                    If progressHubContext IsNot Nothing Then
                        ' This runs on success, failure or early return, so the client's progress
                        ' display is always released for this callbackId.
                        With progressClassTracker
                            RemoveHandler .CurrentActionCaptionChangedEvent, progressEventHandler
                            RemoveHandler .ActionAdded, actionAddedHandler
                            RemoveHandler .ProgressActionItemPropertyChanged, actionItemPropertyChangedEventHandler
                        End With

                        progressHubContext?.Clients?.Client(.SessionId).ProgressReleaseDisplay(callbackId)
                    End If
                End Try

            End With
        Catch ex As Exception
            BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New BooleanResult(False, ex)
        Finally
            ' ExitMethod runs here for every path inside the Try, including the early returns.
            BRDebug.ExitMethod()
        End Try

    End Function

End Class
