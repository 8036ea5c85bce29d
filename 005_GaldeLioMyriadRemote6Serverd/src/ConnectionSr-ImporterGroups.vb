' A SignalR hub method gives a remote client a new importer group built by the station database's
' importer group storage. It finds the caller's connection and stamps its activity time. It then
' requires, in order, a selected station, the remote importer-group management feature, a login
' with directory permissions, and the permission to edit database settings, returning a failed
' result with a message at the first gap. Creation failures are logged on the connection; any
' other exception goes to the outer handler.
Imports System.Threading.Tasks
Imports GaldeLio.Common6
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
    Public Async Function GetNewImporterGroup() As Task(Of ObjectResult(Of ImporterGroups.ImporterGroup)) Implements IImporterGroupsSr.GetNewImporterGroup
        ' The method does no asynchronous work; awaiting an already completed task lets it keep
        ' the Async signature the interface requires.
        Await Task.CompletedTask
        Try
            Dim MyriadConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            MyriadConnection.UpdateMessageReceivedDate()

            ' A negative station id means no station is selected, so no database is available to
            ' create the group in.
            If MyriadConnection.StationId < 0 Then
                PostError(DatabaseResources.NoStationSelectedText)
                Return New ObjectResult(Of ImporterGroups.ImporterGroup)(Nothing, DatabaseResources.NoStationSelectedText)
            End If
            If MyriadConnection.CanRemoteManageImporterGroups = False Then
                PostError("Does not have CanRemoteManageImporterGroups feature")
                Return New ObjectResult(Of ImporterGroups.ImporterGroup)(Nothing, RESStringResources.StationNotEnabledForRemoteImporterGroupManagementText)
            End If
            With MyriadConnection
                ' This checks DirectoryPermissions only; if MyriadPermissions or its General
                ' section is Nothing, the next check throws and the outer Catch handles it.
                If .DirectoryDatabase Is Nothing OrElse .MyriadUser?.DirectoryPermissions Is Nothing Then
                    PostError("Not logged in")
                    Return New ObjectResult(Of ImporterGroups.ImporterGroup)(Nothing, GeneralResources.NotLoggedInText)
                End If

                If .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings = False Then
                    PostError("Doesn't have CanEditDatabaseSettings permissions")
                    Return New ObjectResult(Of ImporterGroups.ImporterGroup)(Nothing, PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText)
                End If

                ' The inner Try keeps creation failures apart from lookup failures: they are
                ' logged with the full exception text at production level before being returned as
                ' an exception result.
                Try
                    Dim Result As ImporterGroups.ImporterGroup = .MyriadDatabase.ImporterGroupStorage.GetNewImporterGroup()
                    Return New ObjectResult(Of ImporterGroups.ImporterGroup)(Result)
                Catch ex As Exception
                    .AddToLog(String.Format(PlayoutStringResources.FailedToCreateNewImporterGroupWithDefaultSettingsValueText, ex.ToString()), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Production)
                    Return New ObjectResult(Of ImporterGroups.ImporterGroup)(ex)
                End Try
            End With
        Catch ex As Exception
            ReportError(RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of ImporterGroups.ImporterGroup)(ex)
        End Try
    End Function
End Class
