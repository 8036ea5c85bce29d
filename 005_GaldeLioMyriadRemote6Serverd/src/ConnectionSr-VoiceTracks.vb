' Serves SignalR hub calls for voice-track placeholders, AI voice link settings (tags, replacement
' words, phrases, system prompt) and database information. Most methods map the caller's SignalR
' connection id to its remote connection, refresh that connection's last-message time, and then
' hand the work to a playout log or to the database service. A negative station id means the
' connection's own station. Writes to AI settings first require remote administration to be
' enabled, then a logged-in user, then the CanEditDatabaseSettings permission. Exceptions are
' reported and returned inside failed result objects, and EnterMethod2 and ExitMethod2 wrap each
' guarded call.
Imports System.Collections.Concurrent
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPublicData.Core.Contribution
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IVoiceTracksSr, MyriadPlayoutCore6.ICredentialsSr, MyriadRemote6.Core.IDatabaseSr, IFavouritesSr, MyriadRemote6.Core.News.INewsSr, MyriadNewsDatabaseCore6.INewsSr6, IOcpSr, IPlayHistorySr, MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager, IReportsSr, IAnalysisSr, ISessionSr, MyriadPlayoutCore6.IStationSr, MyriadRemote6.Core.MyriadTasks.ITasksSr, IConnectionSr, MyriadPlayoutCore6.Connections.RES.IDirectorySr, IImporterGroupsSr, MyriadPlayoutCore6.Connections.RES.ILogSr, MyriadPlayoutCore6.Connections.RES.IMediaSr, MyriadPlayoutCore6.Connections.RES.IScheduleSr, ISecuritySr

    Private _Message As String
    Private Const MAINWEBSITE_URL As String = "mainsite.example"
    Private Const MAX_CONCURRENT_REQUESTS As Integer = 5
    Private Const MAX_CONCURRENT_REQUESTS_TIMEUNIT_SECONDS As Integer = 30
    ''' <summary>
    ''' Shared, so every hub instance sees the same entries; ConcurrentDictionary lets concurrent
    ''' calls add or read entries without extra locking. Keyed by user name.
    ''' </summary>
    Private Shared ReadOnly UserNameRateLimiters As New ConcurrentDictionary(Of String, RateLimiter)
    ''' <summary>
    ''' Same as the user-name map, but keyed by IP address string.
    ''' </summary>
    Private Shared ReadOnly IpAddressRateLimiters As New ConcurrentDictionary(Of String, RateLimiter)
    ''' <summary>
    ''' Initial count of 1 lets only one holder in at a time, across all hub instances because the
    ''' field is Shared.
    ''' </summary>
    Private Shared ReadOnly _FindFirstAvailableMediaIdByItemTypeLock As New SemaphoreSlim(1)


    ''' <summary>
    ''' Creates a group of log items that are setup as a 'session' of Voice Tracking. This may place other voice tracks after this in the log, but this is all worked out in the log. Idea is that the log will create these and then they'll be split into groups by sessionid
    ''' </summary>
    ''' <param name="stationId"></param>
    ''' <param name="vtLogItem"></param>
    ''' <param name="insertBeforeLogItem"></param>
    ''' <param name="splitStationId">As well as splitting the vt placeholder into two on the database, if the splitStationId is > 0 then the item will also be split on the other station (unless it's already a placeholder or there already is one insert after)</param>
    ''' <returns></returns>
    Public Function ReadOrCreateVtPlaceholderSplitStationItems(stationId As Integer, vtLogItem As LogItem, insertBeforeLogItem As LogItem, splitStationId As Integer) As MyriadLog.ReadOrCreateVtPlaceholderResult Implements IVoiceTracksSr.ReadOrCreateVtPlaceholderSplitStationItems
        ' Logs entry with the split station id; the matching ExitMethod2 sits in Finally, so it
        ' runs on every return and on the caught-exception path.
        EnterMethod2(DebugMode.Error, "splitStationId" & splitStationId)
        Try

            ' Resolves the caller from the SignalR connection id. Whether this throws or returns
            ' Nothing so that the next line throws, the Catch turns it into a failed result.
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()

            ' Negative ids mean "the caller's own station": -1 on a connection bound to station 3
            ' becomes 3. Zero is not substituted.
            If stationId < 0 Then
                stationId = remoteConnection.StationId
            End If
            ' The caller's own station uses the log already held by the connection. Any other id
            ' asks the connection's database for that station's shared playout log.
            Dim myriadLog = If(stationId = remoteConnection.StationId, remoteConnection.Log, remoteConnection.MyriadDatabase.GetSharedPlayoutLog(stationId, True))

            ' Placeholder parameters are derived from the voice-track item itself, and the log
            ' receives both the item and these parameters.
            Dim params = VoiceTrackPlaceholderParams.ReadFromLogItem(vtLogItem)

            ' The log does the reading or creating, including any split on splitStationId, and its
            ' result is returned unchanged to the client.
            Return myriadLog.ReadOrCreateVtPlaceholderSplitStationItems(vtLogItem, params, insertBeforeLogItem, splitStationId, remoteConnection.MyriadUser)
        Catch ex As Exception
            ' ReportError yields the message text, which is packed with the exception into the
            ' result so the client gets a failed result rather than a hub exception.
            Dim errMess = ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New MyriadLog.ReadOrCreateVtPlaceholderResult(errMess, ex)
        Finally
            ExitMethod2(DebugMode.Error)
        End Try
    End Function

    ''' <summary>
    ''' Calls MyriadLog directly, with no connection lookup and no Try, so any exception here
    ''' reaches SignalR unhandled.
    ''' </summary>
    Public Function GetAvailableAiVoiceLinkTags() As ObjectResult(Of MyriadLog.AvailableAiVoiceLinkTags) Implements IVoiceTracksSr.GetAvailableAiVoiceLinkTags
        Return New ObjectResult(Of MyriadLog.AvailableAiVoiceLinkTags)(MyriadLog.GetAvailableAiVoiceLinkTags())
    End Function

    ''' <summary>
    ''' Reads the replacement-word dictionary of the resolved station's playout log, as chosen by
    ''' GetPlayoutLog. There is no permission check, unlike the matching write.
    ''' </summary>
    Public Function ReadAiVoiceReplacementWordsDictionary(stationId As Integer) As MyriadLog.AiVoiceReplacementWordsDictionaryResult Implements IVoiceTracksSr.ReadAiVoiceReplacementWordsDictionary
        EnterMethod2(DebugMode.Error, "stationId" & stationId)
        Try

            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()
            If stationId < 0 Then
                stationId = remoteConnection.StationId
            End If
            Return GetPlayoutLog(stationId).ReadAiVoiceReplacementWordsDictionary()
        Catch ex As Exception
            ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            ' CStr(Nothing) makes the argument a typed String, which steers VB to the overload
            ' that takes a message and an exception.
            Return New MyriadLog.AiVoiceReplacementWordsDictionaryResult(CStr(Nothing), ex)
        Finally
            ExitMethod2(DebugMode.Error)
        End Try
    End Function

    ''' <summary>
    ''' Each guard returns before the log is touched. The order is remote admin, then logged-in
    ''' user, then CanEditDatabaseSettings, and it decides which failure message the client sees.
    ''' </summary>
    Public Function WriteAiVoiceReplacementWordsDictionary(stationId As Integer, dictionary As List(Of AiVoiceReplacementWordPair)) As BooleanResult Implements IVoiceTracksSr.WriteAiVoiceReplacementWordsDictionary
        EnterMethod2(DebugMode.Error, "stationId" & stationId)
        Try

            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            With remoteConnection

                .UpdateMessageReceivedDate()

                ' A rejection is recorded in the connection's own log before the failure result is
                ' returned.
                If Not .CanRemoteAdminister Then
                    remoteConnection.AddToLog(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RejectedWriteAiReplacementWordsDictionaryRemoteAdminNotEnabledText)
                    Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.RemoteResources.RemoteAdminFeaturesNotEnabledErrorText)
                End If

                ' The null-conditional chain catches a missing user, missing permissions or
                ' missing General section, so the direct dereferences in the next check cannot hit
                ' a null.
                If .MyriadUser?.MyriadPermissions?.General Is Nothing Then
                    Return New BooleanResult() With {.FailMessage = Localisation.My.Resources.GeneralResources.NotLoggedInText}
                End If

                ' A denial goes to the debug output and to the database history under the
                ' general-settings area, then a failure result is returned.
                If Not .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
                    Append("Doesn't have CanEditDatabaseSettings permissions", DebugMode.Error)
                    remoteConnection.MyriadDatabase.LogActionToHistory(SecurityLogging.AppAreaIdsEnum.DatabaseGeneralSettings, SecurityLogging.EventIdsEnum.AccessToModifySettingsRightNow, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionToEditDatabaseSettingsText)
                    Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DontHaveCorrectPermissionsToEditDatabaseSettingsSoCannotEditAIVoiceLinkReplacementWordsText)
                End If

            End With

            ' Station substitution happens after the permission checks, so the checks depend only
            ' on the connection and not on the target station.
            If stationId < 0 Then
                stationId = remoteConnection.StationId
            End If

            ' Hands the whole client-supplied list to the log and returns the log's BooleanResult
            ' as is.
            Return GetPlayoutLog(stationId).WriteAiVoiceReplacementWordsDictionary(dictionary)
        Catch ex As Exception
            ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(ex)
        Finally
            ExitMethod2(DebugMode.Error)
        End Try
    End Function


    ''' <summary>
    ''' Reading is unguarded apart from the connection lookup. Any signed-in connection can fetch
    ''' the phrase collection.
    ''' </summary>
    Public Function ReadAiVoiceLinkPhraseCollection(stationId As Integer) As ObjectResult(Of AiVoiceLinkPhrasesCollection) Implements IVoiceTracksSr.ReadAiVoiceLinkPhraseCollection
        EnterMethod2(DebugMode.Error, "stationId" & stationId)
        Try

            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()

            If stationId < 0 Then
                stationId = remoteConnection.StationId
            End If

            ' ReadOrCreate means a collection comes back even when the station has none stored
            ' yet.
            Dim phraseCollection = GetPlayoutLog(stationId).ReadOrCreateAiVoicePhraseCollection()

            Return New ObjectResult(Of AiVoiceLinkPhrasesCollection)(phraseCollection)
        Catch ex As Exception
            ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of AiVoiceLinkPhrasesCollection)(ex)
        Finally
            ExitMethod2(DebugMode.Error)
        End Try
    End Function


    ''' <summary>
    ''' Uses the same three guards as the replacement-words write, with phrase-specific rejection
    ''' texts.
    ''' </summary>
    Public Function WriteAiVoiceLinkPhraseCollection(stationId As Integer, item As AiVoiceLinkPhrasesCollection) As BooleanResult Implements IVoiceTracksSr.WriteAiVoiceLinkPhraseCollection
        EnterMethod2(DebugMode.Error, "stationId" & stationId)
        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            With remoteConnection

                .UpdateMessageReceivedDate()

                If Not .CanRemoteAdminister Then
                    remoteConnection.AddToLog(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RejectedWriteAiPhrasesRemoteAdminNotEnabledText)
                    Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.RemoteResources.RemoteAdminFeaturesNotEnabledErrorText)
                End If

                If .MyriadUser?.MyriadPermissions?.General Is Nothing Then
                    Return New BooleanResult() With {.FailMessage = Localisation.My.Resources.GeneralResources.NotLoggedInText}
                End If

                If Not .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
                    Append("Doesn't have CanEditDatabaseSettings permissions", DebugMode.Error)
                    remoteConnection.MyriadDatabase.LogActionToHistory(SecurityLogging.AppAreaIdsEnum.DatabaseGeneralSettings, SecurityLogging.EventIdsEnum.AccessToModifySettingsRightNow, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionToEditDatabaseSettingsText)
                    Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DontHaveCorrectPermissionsToEditDatabaseSettingsSoCannotEditAIVoiceLinkPhrasesText)
                End If

            End With

            If stationId < 0 Then
                stationId = remoteConnection.StationId
            End If

            ' The log persists the collection to a file and its success or failure is passed
            ' straight back.
            Return GetPlayoutLog(stationId).WriteAiVoicePhraseCollectionToFile(item)

        Catch ex As Exception
            ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(ex)
        Finally
            ExitMethod2(DebugMode.Error)
        End Try
    End Function


    ''' <summary>
    ''' Uses the same guard order as the other AI writes. The history entry and the returned message
    ''' are specific to system prompts.
    ''' </summary>
    Public Function WriteAiSystemPrompt(stationId As Integer, systemPrompt As MPDSystemPrompt) As BooleanResult Implements IVoiceTracksSr.WriteAiSystemPrompt
        EnterMethod2(DebugMode.Error, "stationId" & stationId)
        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            With remoteConnection

                .UpdateMessageReceivedDate()

                If Not .CanRemoteAdminister Then
                    remoteConnection.AddToLog(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RejectedWriteAiSystemPromptRemoteAdminNotEnabledText)
                    Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.RemoteResources.RemoteAdminFeaturesNotEnabledErrorText)
                End If

                If .MyriadUser?.MyriadPermissions?.General Is Nothing Then
                    Return New BooleanResult() With {.FailMessage = Localisation.My.Resources.GeneralResources.NotLoggedInText}
                End If

                If Not .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
                    Append("Doesn't have CanEditDatabaseSettings permissions", DebugMode.Error)
                    remoteConnection.MyriadDatabase.LogActionToHistory(SecurityLogging.AppAreaIdsEnum.DatabaseGeneralSettings, SecurityLogging.EventIdsEnum.AccessToModifySettingsRightNow, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionToEditDatabaseSettingsToUpdateAISystemPromptText)
                    Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DontHaveCorrectPermissionsToEditDatabaseSettingsCannotEditTheAISystemPromptsText)
                End If

            End With

            If stationId < 0 Then
                stationId = remoteConnection.StationId
            End If

            ' The prompt is written through the resolved station's log. A negative stationId has
            ' already become the connection's station.
            Return GetPlayoutLog(stationId).WriteAiSystemPromptToFile(systemPrompt)

        Catch ex As Exception
            ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(ex)
        Finally
            ExitMethod2(DebugMode.Error)
        End Try
    End Function

    ''' <summary>
    ''' Builds a new AiVoiceLinkItem from the supplied log item. There is no null check or Try here,
    ''' so a failing constructor raises straight to SignalR.
    ''' </summary>
    Public Function GetAiVoiceLinkFromLogItem(item As LogItem) As ObjectResult(Of AiVoiceLinkItem) Implements IVoiceTracksSr.GetAiVoiceLinkFromLogItem
        Return New ObjectResult(Of AiVoiceLinkItem)(New AiVoiceLinkItem(item))
    End Function


    Public Function UpdateLogItemFromAiVoiceLink(logItem As LogItem, aiItem As AiVoiceLinkItem) As ObjectResult(Of LogItem) Implements IVoiceTracksSr.UpdateLogItemFromAiVoiceLink
        ' A missing argument on either side returns a failed result instead of throwing.
        If logItem Is Nothing OrElse aiItem Is Nothing Then
            Return New ObjectResult(Of LogItem) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoLogVoiceLinkItemSuppliedText}
        End If
        ' SetIntoLogItem changes the passed logItem in place, and that same instance is returned
        ' so the client receives the updated values.
        aiItem.SetIntoLogItem(logItem)

        Return New ObjectResult(Of LogItem)(logItem)
    End Function


    ''' <summary>
    ''' Lists the databases known to the connection's service instance, not only the one currently
    ''' open.
    ''' </summary>
    Public Function ReadDatabases() As ObjectResult(Of List(Of DatabaseDescription)) Implements MyriadRemote6.Core.IDatabaseSr.ReadDatabases
        EnterMethod2(DebugMode.Error, "")
        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()

            Dim databases = remoteConnection.ServiceInstance.GetDatabases()

            ' Logs the count, or "null" when the service returned no collection.
            Append2(___BRDebug.DebugMode, "Result:" & If(databases Is Nothing, "null", databases.Count() & " items"))

            ' A missing collection still gives a result carrying Nothing rather than a failure
            ' message. Otherwise ToList materialises the sequence into a List for sending.
            Return New ObjectResult(Of List(Of DatabaseDescription))(If(databases IsNot Nothing, databases.ToList(), Nothing))
        Catch ex As Exception
            ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of List(Of DatabaseDescription))(ex)
        Finally
            ExitMethod2(DebugMode.Error)
        End Try
    End Function

    Public Function GetDatabaseDescription() As ObjectResult(Of DatabaseDescription) Implements MyriadRemote6.Core.IDatabaseSr.GetDatabaseDescription
        EnterMethod2(DebugMode.Error, "")
        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()

            ' Returns a failure message when the connection has no open database, so the client
            ' can tell that apart from an empty description.
            If remoteConnection.MyriadDatabase Is Nothing Then
                Return New ObjectResult(Of DatabaseDescription) With {.FailMessage = MyriadDatabaseCore6.My.Resources.RemoteResources.NoDatabaseIsCurrentlyOpenErrorText}
            End If

            Dim description = remoteConnection.MyriadDatabase?.DatabaseDescription

            Return New ObjectResult(Of DatabaseDescription)(description)
        Catch ex As Exception
            ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of DatabaseDescription)(ex)
        Finally
            ExitMethod2(DebugMode.Error)
        End Try
    End Function

    ''' <summary>
    ''' Unlike the functions, failures here are only reported on the server, and the client receives
    ''' no result.
    ''' </summary>
    Public Sub CloseDatabase() Implements MyriadRemote6.Core.IDatabaseSr.CloseDatabase
        EnterMethod2(DebugMode.Error, "")
        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()

            ' Closing is delegated to the service instance tied to this connection.
            remoteConnection.ServiceInstance.CloseDatabase()
        Catch ex As Exception
            ReportError(Nothing, "couldn't find connection", ex, True, False)
        Finally
            ExitMethod2(DebugMode.Error)
        End Try
    End Sub

    ''' <summary>
    ''' MyriadDatabase is not checked for Nothing first. With no open database the access throws,
    ''' and the Catch returns the exception as a failed result.
    ''' </summary>
    Public Function GetDatabaseSettings() As ObjectResult(Of DatabaseSettings) Implements MyriadRemote6.Core.IDatabaseSr.GetDatabaseSettings
        EnterMethod2(DebugMode.Error, "")
        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()

            Dim settings = remoteConnection.MyriadDatabase.DatabaseSettings

            ' Calls settings.ToString(), so a null DatabaseSettings also lands in the Catch and
            ' produces a failed result.
            Append2(___BRDebug.DebugMode, String.Format("Result: {0}", settings.ToString()))

            Return New ObjectResult(Of DatabaseSettings)(settings)
        Catch ex As Exception
            ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of DatabaseSettings)(ex)
        Finally
            ExitMethod2(DebugMode.Error)
        End Try
    End Function


End Class
