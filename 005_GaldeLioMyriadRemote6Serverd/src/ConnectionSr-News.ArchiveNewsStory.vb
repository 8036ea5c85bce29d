' Archives a news story on behalf of the SignalR caller whose connection id identifies its remote
' connection. The checks run in a fixed order: the user's news edit permission, then the station's
' remote news access, then an open news database. Each check that fails returns a failed
' BooleanResult before any archiving. After the news database archives the story, success or
' failure is written to the connection's log. Any exception becomes a failed result carrying that
' exception.
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPublicData.Core
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadRemote6.Serverd.Controllers
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Client
Imports Newtonsoft.Json
Partial Public Class ConnectionSr
  Inherits Hub(Of Core.ICallbackSr)
  Implements Core.IVoiceTracksSr, MyriadPlayoutCore6.ICredentialsSr, MyriadRemote6.Core.IDatabaseSr, Core.IFavouritesSr, Core.News.INewsSr, MyriadNewsDatabaseCore6.INewsSr6, Core.IOcpSr, Core.IPlayHistorySr, MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager, Core.IReportsSr, Core.IAnalysisSr, Core.ISessionSr, MyriadPlayoutCore6.IStationSr, Core.MyriadTasks.ITasksSr, Core.IConnectionSr, MyriadPlayoutCore6.Connections.RES.IDirectorySr, Core.IImporterGroupsSr, MyriadPlayoutCore6.Connections.RES.ILogSr, MyriadPlayoutCore6.Connections.RES.IMediaSr, MyriadPlayoutCore6.Connections.RES.IScheduleSr, Core.ISecuritySr

  ''' <summary>
  ''' Archive a story from the news table
  ''' </summary>
  Async Function ArchiveNewsStory(reference As Integer) As Task(Of BooleanResult) Implements Core.News.INewsSr.ArchiveNewsStory
    EnterMethod2(DebugMode.On, $"reference: {reference}")


    Try

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42106 ' Function doesn't return a value on all code paths. Are you missing a 'Return' statement?
      Dim remoteConn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      ' Comparing with Equals(…, True) makes a Nothing anywhere in the null-conditional chain
      ' count as no permission, so a missing database, user or permissions object rejects the call
      ' instead of throwing.
      If Not Equals(remoteConn.MyriadDatabase?.CurrentUser?.MyriadPermissions?.News?.CanEditStories, True) Then
        remoteConn.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ArchiveStoryValueRejectedNoEditPermissionText, reference), AppLogItemStruct.SourceTypeEnum.User, RemoteLogging.LoggingLevelEnum.Normal)
        Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionsToEditStoriesText)
      End If
      ' The received date is refreshed only after the permission check passes, so a rejected call
      ' leaves it unchanged.
      remoteConn.UpdateMessageReceivedDate()

      If Not remoteConn.CanRemoteAccessMyriadNews Then
        Append("Does not have Myriad News feature", DebugMode.On, DebugIndent.None)
        Return New BooleanResult(False, Core.My.Resources.RESStringResources.StationNotEnabledForRemoteMyriadNewsAccessText)
      End If

      If remoteConn.MyriadNewsDatabase Is Nothing Then Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoNewsDatabaseOpenText)

      Dim result = Await remoteConn.MyriadNewsDatabase.ArchiveStoryAsync(reference)
      ' Equals(result?.Result, True) treats a Nothing result as a failure, so that case logs the
      ' failed-archive text.
      If Equals(result?.Result, True) Then
        remoteConn.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ArchivingStoryReferenceValueText, reference), AppLogItemStruct.SourceTypeEnum.User)
      Else
        remoteConn.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ArchivingStoryReferenceValueFailedText, reference), AppLogItemStruct.SourceTypeEnum.User)
      End If
      ' The news database's result is passed back as it is, including Nothing.
      Return result
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Catch ex As Exception
      ' Any exception in the Try block ends up here, including one from a Nothing remoteConn being
      ' dereferenced above.
      ReportError(Nothing, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
      Return New BooleanResult(False, ex)
    Finally
      ' Runs on every path, early returns included, so each EnterMethod2 has a matching exit.
      ExitMethod2(DebugMode.On, "")
    End Try


  End Function


End Class
