Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IVoiceTracksSr
    Implements ICredentialsSr
    Implements IDatabaseSr

    Implements IFavouritesSr
    Implements INewsSr
    Implements INewsSr6
    Implements IOcpSr
    Implements IPlayHistorySr
    Implements IPlayoutManager
    Implements IReportsSr
    Implements IAnalysisSr

    Implements ISessionSr
    Implements IStationSr
    Implements ITasksSr
    Implements IConnectionSr
    Implements IDirectorySr
    Implements IImporterGroupsSr
    Implements ILogSr
    Implements IMediaSr
    Implements IScheduleSr
    Implements ISecuritySr

#Region "ILogSr"

    ''' <summary>
    ''' Copies media details into a log item the client already holds. It uses the connection's own
    ''' log rather than a station's log, so no station id is needed. On success the same logItem
    ''' instance, filled and then sanitised, is returned; on failure the result carries Nothing with
    ''' a message.
    ''' </summary>
    Public Function FillExistingLogItemFromMediaItem(logItem As LogItem,
                                                     mediaItem As MediaItem,
                                                     chainType As MyriadLog.FillLogItemChainTypeEnum) As ObjectResult(Of LogItem) Implements ILogSr.FillExistingLogItemFromMediaItem
        ' Passed to every debug entry and exit call so the trace lines name this method.
        Const method = "FillExistingLogItemFromMediaItem"
        ___BRDebug.EnterMethod2(DebugMode.Log, "", method, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1359)

        ' This check sits before Try, so returning here skips Finally and the exit call on this
        ' line is the only one recorded for this path.
        If logItem Is Nothing OrElse mediaItem Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Log, "missing Log/media item", method, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1362)
            Return New ObjectResult(Of LogItem)(Nothing, PlayoutStringResources.EitherTheLogItemOrMediaItemWasNotSuppliedText)
        End If

        Try
            ' The caller's RemoteConnection is looked up from the SignalR connection id and its
            ' last-message time is updated. A failed lookup throws inside Try and ends in the
            ' Catch below.
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            ' A False result stops before sanitising, so a partly filled item is never returned to
            ' the client.
            Dim result = connection.Log.FillExistingLogItemFromMediaItem(logItem, mediaItem, chainType)
            If Not result Then
                ___BRDebug.Append("failed to fill the log item", DebugMode.Log, DebugIndent.None)
                Return New ObjectResult(Of LogItem)(Nothing, PlayoutStringResources.LogItemCouldNotBeSuccessfullyFilledWithInfoFromMediaItemErrorText)
            End If

            ' RemoteLogEditor is the default. It becomes OnAirStudioRemote only when the
            ' connection has a playout client and that client reports itself as on-air controller.
            ' For example, a connection with no playout client always keeps RemoteLogEditor.
            Dim sanitiseMode = RemoteEditEngine.SanitiseLogItemConnModeEnum.RemoteLogEditor
            If connection.PlayoutRemoteManagerClient IsNot Nothing AndAlso connection.PlayoutRemoteManagerClient.IsOnAirController Then
                sanitiseMode = RemoteEditEngine.SanitiseLogItemConnModeEnum.OnAirStudioRemote
            End If

            ' Sanitising runs after the fill, so the returned item is shaped by this client's
            ' multiple-attribute and time-stretching support flags.
            RemoteEditEngine.SanitiseLogItem(logItem, connection.Log, sanitiseMode,
                                             connection.ClientSupportsMultipleAttributes,
                                             connection.ClientSupportsTimeStretching)

            Return New ObjectResult(Of LogItem)(logItem)

        Catch ex As Exception
            ' Any exception, including a failed connection lookup, is reported and turned into a
            ' failed result instead of reaching the hub caller.
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of LogItem)(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Log, "", method, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1389)
        End Try
    End Function

    ''' <summary>
    ''' Builds a new log item from a media item for the given station's log, then sanitises it the
    ''' same way as the fill method. If mediaItem is Nothing, reading its MediaId for the log
    ''' message throws inside Try, and the call returns as a failed result.
    ''' </summary>
    Public Function GetNewLogItemFromMediaItem(stationId As Integer, mediaItem As MediaItem) As ObjectResult(Of LogItem) Implements ILogSr.GetNewLogItemFromMediaItem

        Const method = "GetNewLogItemFromMediaItem"
        ___BRDebug.EnterMethod2(DebugMode.Log, "stationId" & stationId, method, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1397)

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            Dim item As LogItem = Nothing
            ' The request is recorded as a Minor user entry in the connection's log before the
            ' station log is touched.
            connection.AddToLog(String.Format(PlayoutStringResources.CreatingNewLogItemFromMediaItemValueText, mediaItem.MediaId), AppLogItemStruct.SourceTypeEnum.User, LoggingLevelEnum.Minor)

            Dim oLog = GetPlayoutLog(stationId)
            ' The item the log returns is not checked here; it goes straight to sanitising and is
            ' then wrapped as a successful result.
            item = oLog.GetNewLogItemFromMediaItem(mediaItem)

            ' This uses the same mode rule as the fill method: on-air controllers get
            ' OnAirStudioRemote and all other connections get RemoteLogEditor.
            Dim sanitiseMode = RemoteEditEngine.SanitiseLogItemConnModeEnum.RemoteLogEditor
            If connection.PlayoutRemoteManagerClient IsNot Nothing AndAlso connection.PlayoutRemoteManagerClient.IsOnAirController Then
                sanitiseMode = RemoteEditEngine.SanitiseLogItemConnModeEnum.OnAirStudioRemote
            End If

            RemoteEditEngine.SanitiseLogItem(item, oLog, sanitiseMode,
                                             connection.ClientSupportsMultipleAttributes,
                                             connection.ClientSupportsTimeStretching)

            Return New ObjectResult(Of LogItem)(item)

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of LogItem)(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Log, "", method, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1421)
        End Try

    End Function

    ''' <summary>
    ''' Works like GetNewLogItemFromMediaItem, except that the log looks the media up by its id, so
    ''' the client sends only the integer.
    ''' </summary>
    Public Function GetNewLogItemFromMediaId(stationId As Integer, mediaId As Integer) As ObjectResult(Of LogItem) Implements ILogSr.GetNewLogItemFromMediaId

        Const method = "GetNewLogItemFromMediaId"
        ___BRDebug.EnterMethod2(DebugMode.Log, "stationId" & stationId & ", mediaId:" & mediaId, method, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1427)

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            Dim item As LogItem = Nothing
            ' Only the id is written to the connection's log, because no media item is available
            ' yet at this point.
            connection.AddToLog(String.Format(PlayoutStringResources.CreatingNewLogItemFromMediaIdValueText, mediaId), AppLogItemStruct.SourceTypeEnum.User, LoggingLevelEnum.Minor)

            Dim oLog = GetPlayoutLog(stationId)
            item = oLog.GetNewLogItemFromMediaId(mediaId)

            Dim sanitiseMode = RemoteEditEngine.SanitiseLogItemConnModeEnum.RemoteLogEditor
            If connection.PlayoutRemoteManagerClient IsNot Nothing AndAlso connection.PlayoutRemoteManagerClient.IsOnAirController Then
                sanitiseMode = RemoteEditEngine.SanitiseLogItemConnModeEnum.OnAirStudioRemote
            End If

            RemoteEditEngine.SanitiseLogItem(item, oLog, sanitiseMode,
                                             connection.ClientSupportsMultipleAttributes,
                                             connection.ClientSupportsTimeStretching)

            Return New ObjectResult(Of LogItem)(item)

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of LogItem)(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Log, "", method, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1451)
        End Try

    End Function

    ''' <summary>
    ''' Sets flags on the item identified by logReference in the station's log. Unlike
    ''' SetLogItemLocked, it does not apply the -1 station default, and it passes logReference to
    ''' the log as a Double without converting it.
    ''' </summary>
    Public Function SetLogItemFlags(stationId As Integer, logReference As Double, itemFlags As LogItemFlagsEnum) As BooleanResult Implements ILogSr.SetLogItemFlags
        Const method = "SetLogItemFlags"
        ___BRDebug.EnterMethod2(DebugMode.Log, "stationId" & stationId, method, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1458)

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            ' The flags are logged before the change, so the entry appears even when SetItemFlags
            ' fails.
            connection.AddToLog(String.Format(PlayoutStringResources.SettingLogItemFlagsToValueText, itemFlags), AppLogItemStruct.SourceTypeEnum.User, LoggingLevelEnum.Minor)

            Dim oLog = GetPlayoutLog(stationId)
            ' SetItemFlags' Boolean becomes the result directly, so a False reaches the client
            ' without a fail message.
            Dim result = oLog.SetItemFlags(logReference, itemFlags, True)

            Return New BooleanResult(result)

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Log, "", method, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1477)
        End Try
    End Function

    ''' <summary>
    ''' Locks or unlocks one log item in this order: connection, station default, permission, log
    ''' lookup, item lookup, no-op check, then write. Every early exit returns before anything is
    ''' written.
    ''' </summary>
    Public Function SetLogItemLocked(stationId As Integer, logReference As Double, isLocked As Boolean) As BooleanResult Implements ILogSr.SetLogItemLocked
        Const method = "SetLogItemLocked"
        ___BRDebug.EnterMethod2(DebugMode.Log, "stationId" & stationId, method, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1483)

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            ' if the station is not supplied then use the user station
            If stationId = -1 Then
                ' Only -1 selects the connection's own station. Other negative ids go to
                ' GetPlayoutLog unchanged.
                stationId = connection.StationId
            End If

            ' The null-conditional chain makes this check fail when the user, their permissions or
            ' their log permissions are missing. That is what lets the next line dereference all
            ' three directly.
            If connection.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                ' Returns inside Try still run Finally, so this path records two exit calls: this
                ' one with its reason and the blank one below.
                ___BRDebug.ExitMethod2(DebugMode.Log, "No Logged in security permissions", method, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1496)
                Return New BooleanResult(False, RESStringResources.NoSecurityInfoText)
            End If
            If Not connection.MyriadUser.MyriadPermissions.Log.CanLockUnlockItems Then
                ___BRDebug.ExitMethod2(DebugMode.Log, "User does not have can lock/unlock permission", method, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1501)
                Return New BooleanResult(False, PlayoutStringResources.LoggedInUserDoesNotHavePermissionsToLockUnlockItemsErrorText)
            End If

            ' Joins the locking or unlocking text with the log-item text to make a single Minor
            ' user entry.
            connection.AddToLog(If(isLocked, PlayoutStringResources.LockingText, PlayoutStringResources.UnlockingText) & PlayoutStringResources.LogItemWithSpacesText,
                                AppLogItemStruct.SourceTypeEnum.User, LoggingLevelEnum.Minor)

            Dim oLog = GetPlayoutLog(stationId)

            ' This method checks the log for Nothing before using it, so a missing station gives
            ' the StationNotFound text instead of an exception.
            If oLog Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Log, DatabaseResources.StationNotFoundText, method, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1512)
                Return New BooleanResult(False, DatabaseResources.StationNotFoundText)
            End If

            With oLog

                ' CInt rounds a fractional reference to the nearest integer and sends halves to
                ' the even one: 12.5 reads item 12 and 13.5 reads item 14. A value outside Integer
                ' range throws OverflowException, which the Catch below handles.
                Dim logItem = .ReadItem(CInt(logReference))
                If logItem Is Nothing Then
                    ___BRDebug.ExitMethod2(DebugMode.Log, "Log Item not found", method, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1521)
                    Return New BooleanResult(False, PlayoutStringResources.LogItemNotFoundText)
                End If

                ' if already in the desired state then there's nothing to do
                If logItem.IsLocked = isLocked Then
                    ' When the item is already in the requested state, the call returns True
                    ' without writing, so repeating it has no further effect.
                    ___BRDebug.ExitMethod2(DebugMode.Log, "Already locked/unlocked", method, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1527)
                    Return New BooleanResult(True)
                End If

                ' Only the item object is changed here; the new state is stored by WriteItem on
                ' the next step.
                logItem.IsLocked = isLocked

                Const updateDeepValues = True
                ' The write result is returned as it is, so a False from WriteItem reaches the
                ' client as a failed BooleanResult with no message.
                Dim success = .WriteItem(logItem, updateDeepValues)
                ___BRDebug.ExitMethod2(DebugMode.Log, "Result : " & success, method, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1535)

                Return New BooleanResult(success)

            End With

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Log, "", method, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1544)
        End Try
    End Function

    ''' <summary>
    ''' Changes the mode of the hour identified by sequenceBase in the station's log. The new mode
    ''' is written to the connection's log first, so the entry appears even if the change fails.
    ''' </summary>
    Public Function ChangeLogHourMode(stationId As Integer, sequenceBase As Integer, newHourMode As QaeModeEnum) As BooleanResult Implements ILogSr.ChangeLogHourMode
        Const method = "ChangeLogHourMode"
        ___BRDebug.EnterMethod2(DebugMode.Log, "stationId" & stationId, method, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1594)

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            connection.AddToLog(String.Format(PlayoutStringResources.ChangingLogHourModeToValueText, newHourMode), AppLogItemStruct.SourceTypeEnum.User, LoggingLevelEnum.Minor)

            Dim oLog = GetPlayoutLog(stationId)
            Dim result = oLog.ChangeHourMode(sequenceBase, newHourMode, True)

            Return New BooleanResult(result)

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Log, "", method, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1614)
        End Try
    End Function

    Public Function PopulateAutoHookLogItem(stationId As Integer, item As LogItem) As ObjectResult(Of LogItem) Implements ILogSr.PopulateAutoHookLogItem
        Const method = "PopulateAutoHookLogItem"
        ___BRDebug.EnterMethod2(DebugMode.Log, "stationId" & stationId, method, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1647)

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            ' The log fills the supplied item; on True that same instance is sent back, and on
            ' False an empty result with a fail message is returned.
            If (GetPlayoutLog(stationId).PopulateAutoHookLogItem(item, True)) Then
                Return New ObjectResult(Of LogItem)(item)
            Else
                Return New ObjectResult(Of LogItem)() With {.FailMessage = PlayoutStringResources.CouldNotPopulateTheAutoHookText}
            End If

        Catch ex As Exception
            ' The text returned by ReportError is kept and sent along with the exception, unlike
            ' the other methods here, which return the exception alone.
            Dim errText = ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of LogItem)(errText, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Log, "", method, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1670)
        End Try
    End Function

    ''' <summary>
    ''' Returns the station log's bulk change manager for the given reason. The manager is not
    ''' checked, so a Nothing manager is still wrapped as a result with no failure.
    ''' </summary>
    Public Function GetBulkChangeManager(stationId As Integer, reason As LogBulkChangeManager.BulkChangeManagerReasonEnum) As ObjectResult(Of LogBulkChangeManager) Implements ILogSr.GetBulkChangeManager
        Const method = "GetBulkChangeManager"
        ___BRDebug.EnterMethod2(DebugMode.Log, "stationId" & stationId, method, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1677)

        Try

            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            Dim manager As LogBulkChangeManager = Nothing

            Dim oLog = GetPlayoutLog(stationId)
            manager = oLog.GetBulkChangeManager(reason)

            Return New ObjectResult(Of LogBulkChangeManager)(manager)

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of LogBulkChangeManager)(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Log, "", method, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1695)
        End Try
    End Function


    ''' <summary>
    ''' Reports the station log's IsBulkChangeActive flag. On an exception the result is False with
    ''' the exception attached, so a caller must check the exception to tell "not active" from
    ''' "could not read".
    ''' </summary>
    Public Function IsBulkChangeActive(stationId As Integer) As BooleanResult Implements ILogSr.IsBulkChangeActive
        Const method = "IsBulkChangeActive"
        ___BRDebug.EnterMethod2(DebugMode.Log, "stationId" & stationId, method, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1702)

        Try

            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            Dim result = GetPlayoutLog(stationId).IsBulkChangeActive

            Return New BooleanResult(result)

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Log, "", method, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1720)
        End Try
    End Function

    ''' <summary>
    ''' params is ByRef because Implements needs this signature to match the interface's
    ''' declaration. The same structure is handed to the log's UpdateHourStartTimes.
    ''' </summary>
    Public Function UpdateHourStartTimes(stationId As Integer, ByRef params As UpdateStartTimesStructure) As BooleanResult Implements ILogSr.UpdateHourStartTimes
        Const method = "UpdateHourStartTimes"
        ___BRDebug.EnterMethod2(DebugMode.Log, "stationId" & stationId, method, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1727)

        Try

            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            ' The log's Boolean becomes the result directly; a False carries no fail message,
            ' while an exception comes back attached to a False result.
            Dim result = GetPlayoutLog(stationId).UpdateHourStartTimes(params, True)

            Return New BooleanResult(result)

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Log, "", method, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1744)
        End Try
    End Function

#End Region

End Class
