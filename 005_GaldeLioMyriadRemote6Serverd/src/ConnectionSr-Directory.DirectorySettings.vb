' Server-side SignalR hub methods let a remote client read and write the directory database
' settings. Both find the caller's connection object from the SignalR connection id and stamp its
' last-message time. They then check that remote administration is enabled, that the user's
' general permissions are loaded, and that the user may edit database settings, returning a failed
' result with a message at the first check that fails. Reading fills a new settings object from a
' freshly opened database connection. Writing stores the supplied object, reloads settings, and,
' when a messaging provider exists, publishes a settings-changed topic message.
Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements ICredentialsSr, IDatabaseSr, IFavouritesSr, News.INewsSr, INewsSr6, IOcpSr, IPlayHistorySr, IPlayoutManager, IReportsSr, IAnalysisSr, ISessionSr, IStationSr, MyriadTasks.ITasksSr
    Implements IConnectionSr, IDirectorySr, IImporterGroupsSr, ILogSr, IMediaSr, IScheduleSr, ISecuritySr, IVoiceTracksSr

    Public Async Function ReadDirectorySettings() As Task(Of ObjectResult(Of DirectorySettings)) Implements IDirectorySr.ReadDirectorySettings
        Try
            ' If this lookup throws, the outer Catch reports it with the could-not-find-connection
            ' text and returns the exception inside the result.
            Dim MyriadConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            With MyriadConnection
                ' The activity time is stamped before any permission check, so rejected calls
                ' still count as traffic on the connection.
                .UpdateMessageReceivedDate()

                If .CanRemoteAdminister = False Then
                    MyriadConnection.AddToLog(PlayoutStringResources.RejectedReadDirectorySettingsRemoteAdminNotEnabledText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Production)
                    Return New ObjectResult(Of DirectorySettings)(Nothing, RemoteResources.RemoteAdminFeaturesNotEnabledErrorText)
                End If

                ' The null-conditional chain returns not-logged-in when the user, their
                ' permissions or the General section is missing, which also protects the plain
                ' dereferences on the next line.
                If .MyriadUser?.MyriadPermissions?.General Is Nothing Then Return New ObjectResult(Of DirectorySettings) With {.FailMessage = GeneralResources.NotLoggedInText}
                If .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings = False Then
                    PostError("Doesn't have CanEditDatabaseSettings permissions")
                    Return New ObjectResult(Of DirectorySettings)(Nothing, PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText)
                End If

                Dim DirectorySettings As New DirectorySettings

                ' The connection is opened asynchronously against the directory database's own
                ' name, and the Using block disposes it after the read whether or not the read
                ' throws.
                Dim Connection = Await .DirectoryDatabase.SqlConnectionSettings.GetDatabaseConnectionAsync(.DirectoryDatabase.DatabaseName, True)
                Using Connection
                    ' This call has no leading dot, so it resolves through normal name lookup
                    ' rather than through the With target; it fills the empty settings object from
                    ' the open connection.
                    DirectoryDatabase.ReadSettingsFromConnection(DirectorySettings, Connection)
                End Using

                Dim retVal = New ObjectResult(Of DirectorySettings)(DirectorySettings)
                ___BRDebug.Append2(___BRDebug.DebugMode, $"Result {retVal?.ToString()}")
                Return retVal
            End With

        Catch ex As Exception
            ReportError(RESStringResources.CouldntFindConnectionErrorText, ex)
            ' Exceptions are not rethrown to the client; they travel back inside the result
            ' object.
            Return New ObjectResult(Of DirectorySettings)(ex)
        End Try
    End Function

    Public Async Function WriteDirectorySettingsWithParams(settings As Directory6.DirectorySettings, params As IDirectorySr.WriteDirectorySettingsParams) As Task(Of BooleanResult) Implements IDirectorySr.WriteDirectorySettingsWithParams
        Try
            ' Null settings are rejected before the connection lookup, so such a call does not
            ' update the activity time.
            If settings Is Nothing Then Return New BooleanResult With {.FailMessage = PlayoutStringResources.NoSettingsWereSuppliedText}

            Dim MyriadConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            With MyriadConnection
                .UpdateMessageReceivedDate()

                If .CanRemoteAdminister = False Then
                    MyriadConnection.AddToLog(PlayoutStringResources.RejectedWriteDirectorySettingsRemoteAdminNotEnabledText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Production)
                    Return New BooleanResult(False, RemoteResources.RemoteAdminFeaturesNotEnabledErrorText)
                End If

                If .MyriadUser?.MyriadPermissions?.General Is Nothing Then Return New BooleanResult With {.FailMessage = GeneralResources.NotLoggedInText}
                If .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings = False Then
                    PostError("Doesn't have CanEditDatabaseSettings permissions")
                    Return New BooleanResult(False, PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText)
                End If

                ' Copying the currently loaded auth settings into the incoming object makes the
                ' write store the existing auth values in place of the client's; note that the
                ' caller's object itself is changed.
                If params.WriteAuthProviderSettings = False Then
                    'Don't write the Auth Provider settings
                    settings.CopyAuthSettings(MyriadConnection.DirectoryDatabase.DirectorySettings)
                End If

                Dim WriteResult = .DirectoryDatabase.WriteSettings(settings)
                ' A Nothing write result makes this comparison non-true, so nothing is logged,
                ' reloaded or published, and Nothing is what the method returns.
                If WriteResult?.Result = True Then
                    MyriadConnection.AddToLog(PlayoutStringResources.WrittenDatabaseSettingsText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Production)

                    'SAFETY! Need to re-read the settings to ensure that the new settings are actually used by everything!
                    .DirectoryDatabase.ReadSettings(True)
                    ' Both the connection's directory database and the application-wide one are
                    ' reloaded, so code that reads either instance sees the new values.
                    My.Application.DirectoryDatabase.ReadSettings(True)

                    ' Notification only follows a successful write. Because the send is awaited
                    ' inside the Try, a send failure returns an exception result even though the
                    ' settings were already stored.
                    If RemoteEditEngine.Current.AzureMessagingProvider IsNot Nothing Then
                        Dim topic As MyriadCore6.ServiceMessaging.TopicStructure = New MyriadCore6.ServiceMessaging.TopicStructure(MyriadCore6.ServiceMessaging.TopicStructure.TopicEnum.SettingsChanged)
                        Dim message As New MyriadDatabaseCore6.Messaging.SettingsChangedMessage With {
                            .SettingsType = MyriadDatabaseCore6.Messaging.SettingsChangedMessage.SettingsTypeEnum.Directory
                        }
                        Await RemoteEditEngine.Current.AzureMessagingProvider.SendTopicMessageAsync(topic, message)
                    End If
                End If

                ___BRDebug.Append2(___BRDebug.DebugMode, $"Result {WriteResult?.ToString()}")
                ' The write result is passed back unchanged, including any failure message it
                ' carries.
                Return WriteResult
            End With
        Catch ex As Exception
            ReportError(RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New BooleanResult(ex)
        End Try
    End Function

End Class
