Imports GaldeLio.Common6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Messaging
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadDatabaseCore6.OCP.SocialMedia
Imports GaldeLio.MyriadDatabaseCore6.SocialMedia
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports GaldeLio.MyriadRemote6.Core.Session
Imports GaldeLio.MyriadRemote6.Core.Utility
Imports GaldeLio.MyriadRemote6.Serverd.RemoteEditEngine
Imports Microsoft.AspNet.SignalR
Imports Newtonsoft.Json.Linq

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IVoiceTracksSr,
        ICredentialsSr,
        IDatabaseSr,
        IFavouritesSr,
        News.INewsSr,
        INewsSr6,
        IOcpSr,
        IPlayHistorySr,
        MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager,
        IReportsSr,
        IAnalysisSr,
        ISessionSr,
        IStationSr,
        MyriadTasks.ITasksSr,
        IConnectionSr,
        MyriadPlayoutCore6.Connections.RES.IDirectorySr,
        IImporterGroupsSr,
        MyriadPlayoutCore6.Connections.RES.ILogSr,
        MyriadPlayoutCore6.Connections.RES.IMediaSr,
        MyriadPlayoutCore6.Connections.RES.IScheduleSr,
        ISecuritySr

#Region "SignalR"

#Region "Credentials"

    ''' <summary>
    ''' Updates one kind of stored credential for a station, chosen by params.CredentialsType.
    ''' Shared checks run first: station id, params, username and password, then login. Each branch
    ''' then checks its own feature flag, reads the current settings, changes only the credential
    ''' fields and writes them back. On success it publishes a settings-changed message when a
    ''' messaging provider exists. Every outcome, including an unknown type, returns a
    ''' BooleanResult, and exceptions become a failed result.
    ''' </summary>
    Async Function WriteStationCredentials(stationId As Integer, params As IStationSr.WriteCredentialsParam) As Task(Of BooleanResult) Implements IStationSr.WriteStationCredentials
        ___BRDebug.EnterMethod2(DebugMode.SignalR, "", "WriteStationCredentials", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Station.vb", 607)
        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With remoteConnection
                .UpdateMessageReceivedDate()
                ' A negative id means no station was given, so the session's current station is
                ' used. If that is negative too, the call is rejected on the next line.
                If stationId < 0 Then
                    stationId = .StationId
                End If
                If stationId < 0 Then ___BRDebug.Append(DatabaseResources.NoStationSelectedText, DebugMode.SignalR, DebugIndent.None) : Return New BooleanResult(False, DatabaseResources.NoStationSelectedText)
                ' A missing params object is rejected before any of its fields are read.
                If params Is Nothing Then ___BRDebug.Append("Null params", DebugMode.SignalR, DebugIndent.None) : Return New BooleanResult(False, DatabaseResources.NoParametersSuppliedText)
                ' Rejects only when both fields are blank, so one filled field is enough. This
                ' check applies to every credentials type, so a Facebook pages request must also
                ' carry a username or a password besides its token and page id.
                If String.IsNullOrWhiteSpace(params.Username) AndAlso String.IsNullOrWhiteSpace(params.Password) Then ___BRDebug.Append("Missing username or password", DebugMode.SignalR, DebugIndent.None) : Return New BooleanResult(False, PlayoutStringResources.MissingUsernameAndPasswordText)

                ' Login here is judged by the directory database and the user's directory
                ' permissions.
                If .DirectoryDatabase Is Nothing OrElse .MyriadUser?.DirectoryPermissions Is Nothing Then ___BRDebug.Append("Not logged in", DebugMode.SignalR, DebugIndent.None) : Return New BooleanResult(False, GeneralResources.NotLoggedInText)

                ' Each branch returns on every path, so control never falls out of the Select.
                Select Case params.CredentialsType
                    Case IStationSr.CredentialsTypeEnum.OCPBluesky
                        If String.IsNullOrWhiteSpace(params.Username) AndAlso String.IsNullOrWhiteSpace(params.Password) Then ___BRDebug.Append("Missing username or password", DebugMode.SignalR, DebugIndent.None) : Return New BooleanResult(False, PlayoutStringResources.MissingUsernameAndPasswordText)
                        ' Bluesky credentials need the OCP management feature rather than remote
                        ' administration.
                        If Not .CanRemoteManageOcp Then ___BRDebug.Append("Does not have CanRemoteManageOcp feature", DebugMode.SignalR, DebugIndent.None) : Return New BooleanResult(False, RESStringResources.StationNotEnabledForRemoteOCPManagementText)

                        Dim OCPSettings = Await remoteConnection.MyriadDatabase.OcpStorage.ReadStationSettingsAsync(stationId)
                        If OCPSettings Is Nothing Then
                            ___BRDebug.Append("No OCP Station Settings found", DebugMode.SignalR, DebugIndent.None)
                            Return New BooleanResult(False, PlayoutStringResources.NoOCPStationSettingsFoundText)
                        Else
                            ' In Visual Basic a Nothing string compares as empty, so a null
                            ' username or password also leaves the stored value unchanged.
                            If params.Username > "" Then OCPSettings.BlueskyIdentity = params.Username 'Don't set blank username as this would stop publishing.
                            If params.Password > "" Then OCPSettings.BlueskyPassword = params.Password.EncryptPassword 'Don't change password to blank because it will be reported as this is how we hide unencrypted passwords, and so will stop publishing
                            ' The whole OCP settings object read above is written back, so fields
                            ' other than the Bluesky ones keep their stored values.
                            Dim success = Await remoteConnection.MyriadDatabase.OcpStorage.WriteStationSettingsAsync(stationId, OCPSettings, True)
                            If success Then
                                If RemoteEditEngine.Current.AzureMessagingProvider IsNot Nothing Then
                                    ' The message identifies the station by the OCP station
                                    ' reference string, not by the numeric station id.
                                    Dim topic As New TopicStructure(TopicStructure.TopicEnum.SettingsChanged)
                                    Dim message As New SettingsChangedMessage With {
                                        .SettingsType = SettingsChangedMessage.SettingsTypeEnum.OcpStationSettings,
                                        .SettingsReferenceString = OCPSettings.StationReference
                                    }
                                    Await RemoteEditEngine.Current.AzureMessagingProvider.SendTopicMessageAsync(topic, message)
                                End If
                                .AddToLog(String.Format(PlayoutStringResources.UpdatedOCPBlueskyCredentialsForStationValueText, remoteConnection.StationName), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)
                            Else
                                .AddToLog(String.Format(PlayoutStringResources.FailedToWriteOCPBlueskyCredentialsForStationValueText, remoteConnection.StationName), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)
                            End If
                            ' Both outcomes are logged to the session before the plain success
                            ' flag is returned.
                            Return New BooleanResult(success)
                        End If

                    Case IStationSr.CredentialsTypeEnum.MyriadRemoteConnection
                        If String.IsNullOrWhiteSpace(params.Username) AndAlso String.IsNullOrWhiteSpace(params.Password) Then ___BRDebug.Append("Missing username or password", DebugMode.SignalR, DebugIndent.None) : Return New BooleanResult(False, PlayoutStringResources.MissingUsernameAndPasswordText)
                        ' Remote database connection credentials require remote administration.
                        If Not .CanRemoteAdminister Then ___BRDebug.Append("Does not have CanRemoteAdminister feature", DebugMode.SignalR, DebugIndent.None) : Return New BooleanResult(False, RESStringResources.StationNotEnabledForRemoteAdministrationText)

                        ' The connection is looked up by params.ConnectionNumber among
                        ' DatabaseRemote connections. If the result or its connection is missing,
                        ' the read result is passed back as the failure.
                        Dim connectionResult = Await remoteConnection.MyriadDatabase.ReadDatabaseConnectionAsync(Of RemoteDatabaseSettings)(ConnectionTypeEnum.DatabaseRemote, params.ConnectionNumber)
                        Dim connection = connectionResult?.Result
                        If connection Is Nothing Then ___BRDebug.Append($"Failed to read connection '{connectionResult?.FailAndExceptionMessage()}'", DebugMode.SignalR, DebugIndent.None) : Return New BooleanResult(connectionResult)

                        ' Unlike the other branches, both fields are assigned exactly as supplied,
                        ' so a blank username or password replaces the stored one.
                        connection.Username = params.Username
                        connection.Password = params.Password
                        ' Written for the resolved station id. The write's own result is returned,
                        ' and this type publishes no settings-changed message.
                        Dim success = Await remoteConnection.MyriadDatabase.WriteStationConnectionAsync(stationId, connection)
                        ' Success and failure are both logged with the connection number; the
                        ' failure entry also includes the write's message.
                        If success.IsSuccess Then
                            .AddToLog($"Updated Remote Database credentials for Connection {params.ConnectionNumber}", AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)
                        Else
                            .AddToLog(String.Format(PlayoutStringResources.FailedToWriteRemoteDatabaseCredentialsForConnectionText, params.ConnectionNumber, success.FailOrExceptionMessage), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)
                        End If
                        Return success

                    Case IStationSr.CredentialsTypeEnum.MainlogsDropbox
                        If String.IsNullOrWhiteSpace(params.Username) AndAlso String.IsNullOrWhiteSpace(params.Password) Then ___BRDebug.Append("Missing username or password", DebugMode.SignalR, DebugIndent.None) : Return New BooleanResult(False, PlayoutStringResources.MissingUsernameAndPasswordText)
                        If Not .CanRemoteAdminister Then ___BRDebug.Append("Does not have CanRemoteAdminister feature", DebugMode.SignalR, DebugIndent.None) : Return New BooleanResult(False, RESStringResources.StationNotEnabledForRemoteAdministrationText)

                        ' Read synchronously, unlike the OCP reads. The MainLogs section of the
                        ' result holds the Dropbox tokens.
                        Dim stationSettings = remoteConnection.MyriadDatabase.ReadStationSettings(stationId)
                        If stationSettings Is Nothing Then ___BRDebug.Append("No Station Settings found", DebugMode.SignalR, DebugIndent.None) : Return New BooleanResult(False, PlayoutStringResources.NoStationSettingsFoundText)
                        ' The token change depends on Username and the refresh token change on
                        ' Password. A caller must send a non-empty value in the matching field for
                        ' each token to be replaced.
                        If params.Username > "" Then stationSettings.Result.MainLogs.DropboxToken = params.Token 'Don't set blank creds as they should only ever be updated from effectively empty
                        If params.Password > "" Then stationSettings.Result.MainLogs.DropboxRefreshToken = params.RefreshToken 'Don't set blank creds as they should only ever be updated from effectively empty
                        ' The whole station settings object is written back, so other sections
                        ' keep the values just read.
                        Dim success = Await remoteConnection.MyriadDatabase.WriteStationSettingsAsync(stationSettings.Result, False)

                        ' Success is taken from the write result's Result flag, and the same
                        ' object is wrapped into the returned BooleanResult.
                        If success.Result Then
                            If RemoteEditEngine.Current.AzureMessagingProvider IsNot Nothing Then
                                ' The message identifies the station by its numeric id converted
                                ' to a string.
                                Dim topic As New TopicStructure(TopicStructure.TopicEnum.SettingsChanged)
                                Dim message As New SettingsChangedMessage With {
                                    .SettingsType = SettingsChangedMessage.SettingsTypeEnum.StationSettings,
                                    .SettingsReferenceString = CStr(stationId)
                                    }
                                Await RemoteEditEngine.Current.AzureMessagingProvider.SendTopicMessageAsync(topic, message)
                            End If
                            .AddToLog(String.Format(PlayoutStringResources.UpdatedMainlogsDropboxCredentialsForStation0Text, remoteConnection.StationName), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)
                        Else
                            .AddToLog(String.Format(PlayoutStringResources.FailedToWriteMainlogsDropboxCredentialsForStation0Text, remoteConnection.StationName), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)
                        End If
                        Return New BooleanResult(success)
                    ' Same flow as the main logs branch, applied to the AdvertLogs section.
                    Case IStationSr.CredentialsTypeEnum.AdvertlogsDropbox
                        If String.IsNullOrWhiteSpace(params.Username) AndAlso String.IsNullOrWhiteSpace(params.Password) Then ___BRDebug.Append("Missing username or password", DebugMode.SignalR, DebugIndent.None) : Return New BooleanResult(False, PlayoutStringResources.MissingUsernameAndPasswordText)
                        If Not .CanRemoteAdminister Then ___BRDebug.Append("Does not have CanRemoteAdminister feature", DebugMode.SignalR, DebugIndent.None) : Return New BooleanResult(False, RESStringResources.StationNotEnabledForRemoteAdministrationText)

                        Dim stationSettings = remoteConnection.MyriadDatabase.ReadStationSettings(stationId)
                        If stationSettings Is Nothing Then ___BRDebug.Append("No Station Settings found", DebugMode.SignalR, DebugIndent.None) : Return New BooleanResult(False, PlayoutStringResources.NoStationSettingsFoundText)
                        If params.Username > "" Then stationSettings.Result.AdvertLogs.DropboxToken = params.Token 'Don't set blank creds as they should only ever be updated from effectively empty
                        If params.Password > "" Then stationSettings.Result.AdvertLogs.DropboxRefreshToken = params.RefreshToken 'Don't set blank creds as they should only ever be updated from effectively empty
                        Dim success = Await remoteConnection.MyriadDatabase.WriteStationSettingsAsync(stationSettings.Result, False)

                        If success.Result Then
                            If RemoteEditEngine.Current.AzureMessagingProvider IsNot Nothing Then
                                Dim topic As New TopicStructure(TopicStructure.TopicEnum.SettingsChanged)
                                Dim message As New SettingsChangedMessage With {
                                    .SettingsType = SettingsChangedMessage.SettingsTypeEnum.StationSettings,
                                    .SettingsReferenceString = CStr(stationId)
                                    }
                                Await RemoteEditEngine.Current.AzureMessagingProvider.SendTopicMessageAsync(topic, message)
                            End If
                            .AddToLog(String.Format(PlayoutStringResources.UpdatedAdvertlogsDropboxCredentialsForStation0Text, remoteConnection.StationName), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)
                        Else
                            .AddToLog(String.Format(PlayoutStringResources.FailedToWriteAdvertlogsDropboxCredentialsForStation0Text, remoteConnection.StationName), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)
                        End If
                        Return New BooleanResult(success)

                    Case IStationSr.CredentialsTypeEnum.OCPFacebookPages
                        ' Facebook pages need remote administration plus a token and a page id.
                        ' The username and password check above still applies.
                        If Not .CanRemoteAdminister Then ___BRDebug.Append("Does not have CanRemoteAdminister feature", DebugMode.SignalR, DebugIndent.None) : Return New BooleanResult(False, RESStringResources.StationNotEnabledForRemoteAdministrationText)
                        If String.IsNullOrWhiteSpace(params.Token) Then ___BRDebug.Append("Missing token", DebugMode.SignalR, DebugIndent.None) : Return New BooleanResult(False, PlayoutStringResources.MissingTokenText)
                        If String.IsNullOrWhiteSpace(params.FacebookPageId) Then ___BRDebug.Append("Missing Facebook Page Id", DebugMode.SignalR, DebugIndent.None) : Return New BooleanResult(False, PlayoutStringResources.MissingFacebookPageIdText)

                        ' OCP settings must already exist; nothing is created for a station that
                        ' has none.
                        Dim OCPSettings = Await remoteConnection.MyriadDatabase.OcpStorage.ReadStationSettingsAsync(stationId)
                        If OCPSettings Is Nothing Then ___BRDebug.Append("No Station Settings found", DebugMode.SignalR, DebugIndent.None) : Return New BooleanResult(False, PlayoutStringResources.NoStationSettingsFoundText)

                        ' Gets the pages for the supplied token from FacebookAuth and keeps the
                        ' first one whose PageId equals the requested id. If none matches, the
                        ' request is rejected before anything is changed.
                        Dim facebookPageInfo = (New FacebookAuth("YOUR_FACEBOOK_APP_ID", "YOUR_FACEBOOK_APP_SECRET")).AcquirePages(params.Token).Where(Function(pg) pg.PageId = params.FacebookPageId).FirstOrDefault
                        If facebookPageInfo Is Nothing Then ___BRDebug.Append("No Facebook page with this Id", DebugMode.SignalR, DebugIndent.None) : Return New BooleanResult(False, PlayoutStringResources.NoFacebookPageWithThisIdText)

                        OCPSettings.FacebookAuthToken = params.Token
                        ' The page's own access token is stored through EncryptPassword with
                        ' IsTokenEncrypted set, replacing any page stored before.
                        OCPSettings.FacebookPage = New FacebookPageDescriptor With {.PageId = facebookPageInfo.PageId, .AccessToken = facebookPageInfo.AccessToken.EncryptPassword, .IsTokenEncrypted = True, .PageName = facebookPageInfo.PageName}
                        ' Returned as a plain success flag. On success the settings-changed
                        ' message uses the OCP station reference, as in the Bluesky branch.
                        Dim success = Await remoteConnection.MyriadDatabase.OcpStorage.WriteStationSettingsAsync(stationId, OCPSettings, True)
                        If success Then
                            If RemoteEditEngine.Current.AzureMessagingProvider IsNot Nothing Then
                                Dim topic As New TopicStructure(TopicStructure.TopicEnum.SettingsChanged)
                                Dim message As New SettingsChangedMessage With {
                                    .SettingsType = SettingsChangedMessage.SettingsTypeEnum.OcpStationSettings,
                                    .SettingsReferenceString = OCPSettings.StationReference
                                }
                                Await RemoteEditEngine.Current.AzureMessagingProvider.SendTopicMessageAsync(topic, message)
                            End If
                            .AddToLog($"Updated OCP Facebook credentials for Station '{remoteConnection.StationName}'", AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)
                        Else
                            .AddToLog(String.Format(PlayoutStringResources.FailedToWriteOcpFacebookCredentialsForStation0Text, remoteConnection.StationName), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)
                        End If
                        Return New BooleanResult(success)
                    ' Any type not handled above is rejected, including enum values added later.
                    Case Else
                        ___BRDebug.Append("Invalid Credentials Type", DebugMode.SignalR, DebugIndent.None)
                        Return New BooleanResult(False, PlayoutStringResources.InvalidCredentialsTypeText)
                End Select
            End With

        Catch ex As Exception
            ' Any exception from a read, write or publish is reported and returned as a failed
            ' result; the Finally below still closes the debug trace.
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.SignalR, "", "WriteStationCredentials", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Station.vb", 896)
        End Try
    End Function


#End Region

#End Region

End Class
