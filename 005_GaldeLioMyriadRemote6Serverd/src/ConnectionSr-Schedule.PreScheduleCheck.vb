' Runs a pre-scheduling check over a range of hours for a remote SignalR client and streams
' progress back to that client while the check runs. It checks the input, the open database, the
' station, the login and the mass-edit permission in turn. When the station has SchedulePlus and
' exports are requested, it also checks export entitlements. Each failed check returns a result
' carrying a message rather than throwing. Progress events from a tracker are forwarded to the
' calling connection under the caller's callback id, and are detached once AutoSchedule finishes.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AutoSchedule
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

#Region "Implements"
    Implements IScheduleSr
#End Region 'Implements

#Region "Methods"

    ''' <summary>
    ''' callbackId is passed back unchanged in every progress call, so the client can match updates
    ''' to this request.
    ''' </summary>
    Public Async Function PreScheduleCheck(params As IScheduleSr.AutoScheduleLogByTaskParams, callbackId As Integer) As Task(Of PreScheduleCheckResult) Implements IScheduleSr.PreScheduleCheck

        ___BRDebug.EnterMethod2(DebugMode.SignalR, "")
        ' This return happens before the outer Try, so its Finally will not log the exit and
        ' ExitMethod2 has to be called here.
        If params Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.SignalR, "No params supplied")
            Return New PreScheduleCheckResult(DatabaseResources.NoParamsSuppliedText)
        End If
        Try
            ' Exceptions raised here or in any later step outside the inner Try go to the outer
            ' Catch and come back as a failed result.
            Dim myriadConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            myriadConnection.UpdateMessageReceivedDate()
            If myriadConnection.MyriadDatabase Is Nothing Then
                ___BRDebug.Append("No DB open", DebugMode.SignalR, DebugIndent.None)
                Return New PreScheduleCheckResult(PlayoutStringResources.NoDatabaseOpenedText)
            End If
            ' A StationId given in params takes precedence over the connection's current station,
            ' and a negative id means no station is selected.
            Dim stationId = If(params.StationId, myriadConnection.StationId)
            If stationId < 0 Then
                ___BRDebug.Append(DatabaseResources.NoStationSelectedText, DebugMode.SignalR, DebugIndent.None)
                Return New PreScheduleCheckResult(DatabaseResources.NoStationSelectedText)
            End If

            ' The null-conditional chain treats a missing user, missing permissions or missing log
            ' permissions as not logged in, which makes the direct member access in the next check
            ' valid.
            If myriadConnection.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                ___BRDebug.Append("Not logged in", DebugMode.SignalR, DebugIndent.None)
                Return New PreScheduleCheckResult(GeneralResources.NotLoggedInText)
            End If
            If Not myriadConnection.MyriadUser.MyriadPermissions.Log.CanMassEditLogRemotely Then
                ___BRDebug.Append("Doesn't have CanMassEditLogRemotely permissions", DebugMode.SignalR, DebugIndent.None)
                Return New PreScheduleCheckResult(PlayoutStringResources.NoPermissionsToMassEditLogRemotelyByAddingANewHourText)
            End If

            Dim schedulePlus = Await myriadConnection.MyriadDatabase.ReadStationEnablerCodeAsync(stationId, False, False, True)
            ' Entitlements are checked only when an enabler code was read, its SchedulePlus flag
            ' is set and the caller asked to send to station exports.
            If schedulePlus IsNot Nothing AndAlso schedulePlus.SchedulePlus AndAlso params.SendToStationExports Then
                Dim commandEntitlementResult = Await myriadConnection.MyriadDatabase.CheckStationExportFormatsEntitlementsAsync(stationId)
                If Not commandEntitlementResult.IsSuccess Then
                    ___BRDebug.Append(String.Format("Failed CheckStationExportsEntitlement '{0}'", commandEntitlementResult?.FailOrExceptionMessage()), DebugMode.SignalR, DebugIndent.None)
                    Return New PreScheduleCheckResult(commandEntitlementResult)
                End If
            End If

            ' Each handler sends the event's sender to this one client, found by SessionId, tagged
            ' with callbackId.
            Dim callbacks = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()

            Dim captionChangedHandler As ProgressClass.CurrentActionCaptionChangedEventEventHandler =
                Sub(sender, e) callbacks?.Clients?.Client(myriadConnection.SessionId).ProgressRequestDisplay(callbackId, sender)
            Dim actionAddedHandler As ProgressClass.ActionAddedEventHandler =
                Sub(sender, e) callbacks?.Clients?.Client(myriadConnection.SessionId).ProgressRequestDisplay(callbackId, sender)
            Dim itemPropertyChangedHandler As ProgressClassTracker.ProgressActionItemPropertyChangedEventHandler =
                Sub(sender, e) callbacks?.Clients?.Client(myriadConnection.SessionId).ProgressRequestDisplay(callbackId, sender)

            ' The caption uses the rounded hour count when IsSameHour reports different hours, and
            ' otherwise the first hour in local time. It is built before the widening below, so
            ' 10:00 to 13:00 gives 3.
            Dim progress = New ProgressClassTracker With {
                .MultiLine = True,
                .ShowSuccess = True,
                .MultiLineCaption = String.Format(SchedulingResources.PreSchedule0Text, If(Not IsSameHour(params.FirstHourUtc, params.LastHourUtc),
                    DirectCast(Math.Round((params.LastHourUtc - params.FirstHourUtc).TotalHours, 0), Object),
                    params.FirstHourUtc.ToLocalTime.ToString))
                }

            ' Handlers are attached and the tracker first shown only when a hub context exists,
            ' and the Finally checks the same condition before undoing this.
            If callbacks IsNot Nothing Then
                AddHandler progress.CurrentActionCaptionChangedEvent, captionChangedHandler
                AddHandler progress.ActionAdded, actionAddedHandler
                AddHandler progress.ProgressActionItemPropertyChanged, itemPropertyChangedHandler
                callbacks?.Clients?.Client(myriadConnection.SessionId).ProgressRequestDisplay(callbackId, progress)
            End If
            ' params is changed in place, so the caller's object leaves with the user, progress
            ' and silent mode set.
            params.CurrentUser = myriadConnection.MyriadUser
            params.Progress = progress
            params.SilentMode = True

            Dim AutoSchedule = New Global.GaldeLio.MyriadDatabaseCore6.AutoSchedule(myriadConnection.MyriadDatabase, stationId, Nothing)

            ' The range is widened to whole hours: 10:25 to 13:40 becomes 10:00:00 to 13:59:59.
            ' The kind is set to UTC without converting the time.
            params.FirstHourUtc = New Date(params.FirstHourUtc.Year, params.FirstHourUtc.Month, params.FirstHourUtc.Day, params.FirstHourUtc.Hour, 0, 0, DateTimeKind.Utc)
            params.LastHourUtc = New Date(params.LastHourUtc.Year, params.LastHourUtc.Month, params.LastHourUtc.Day, params.LastHourUtc.Hour, 59, 59, DateTimeKind.Utc)

            Try
                Return Await AutoSchedule.PreScheduleCheckAsync(params)
            Catch ex As Exception
                ___BRDebug.ReportError("couldn't start the pre-scheduling process", ex, True)
                Return New PreScheduleCheckResult(ex)
            Finally
                ' Handlers are removed so the tracker stops pushing to this connection after
                ' return, and then the client's display is released.
                If callbacks IsNot Nothing Then
                    RemoveHandler progress.CurrentActionCaptionChangedEvent, captionChangedHandler
                    RemoveHandler progress.ActionAdded, actionAddedHandler
                    RemoveHandler progress.ProgressActionItemPropertyChanged, itemPropertyChangedHandler
                    callbacks?.Clients?.Client(myriadConnection.SessionId).ProgressReleaseDisplay(callbackId)
                End If
            End Try
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New PreScheduleCheckResult(ex)
        Finally
            ' Every path that enters the outer Try logs its exit here.
            ___BRDebug.ExitMethod2(DebugMode.SignalR, "")
        End Try

    End Function
#End Region 'Methods

End Class
