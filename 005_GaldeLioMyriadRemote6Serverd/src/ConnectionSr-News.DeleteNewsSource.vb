' Deletes a news source on behalf of a remote client as part of the SignalR hub class
' ConnectionSr. The request passes a chain of guard checks: news database use enabled, a known
' connection with news access, an open database, a non-legacy setup, and a News6 database. If a
' messaging provider is present, the delete is only published as a topic message. Otherwise it
' runs directly against the connection's database. Every outcome is returned as a BooleanResult
' rather than thrown.
Imports System.Net.Http
Imports GaldeLio.Common6
Imports GaldeLio.Common6.DateTimeExt
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.FileServers
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Notifications
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6.Database
Imports GaldeLio.MyriadNewsDatabaseCore6.Project
Imports GaldeLio.MyriadNewsDatabaseCore6.Story
Imports GaldeLio.MyriadNewsDatabaseCore6.User
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Database
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadPlayoutCore6.NewsChange
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadRemote6.Serverd.Database.Media
Imports Microsoft.AspNet.SignalR
Imports Newtonsoft.Json
Imports SocialMedia = GaldeLio.MyriadDatabaseCore6.OCP.SocialMedia

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements INewsSr


#Region "Project locking"


#End Region

#Region "Properties"

#Region "Groups"


#End Region

#End Region

#Region "Functions"

#Region "Project management"

#Region "Project locking"


#End Region

#Region "News Sources"

#End Region

#Region "INewsSr"

#End Region

#End Region

    Private Async Function DeleteNewsSource(reference As Integer, deleteConfigFile As Boolean, configFile As String) As Task(Of BooleanResult) Implements INewsSr6.DeleteNewsSource
        ' This awaits an already finished task, so it does not yield; the checks below run
        ' synchronously until the first real await.
        Await Task.CompletedTask
        ___BRDebug.EnterMethod2(DebugMode.Remote, "", "DeleteNewsSource", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-News.vb", 1752)
        ' This check runs before the Try block, so it logs its own exit and returns before any
        ' connection lookup.
        If Not My.Application.RemoteEditServerSettings.UseNewsDatabase Then
            ___BRDebug.ExitMethod2(DebugMode.Remote, "News database access disabled", "DeleteNewsSource", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-News.vb", 1755)
            Return New BooleanResult(False, PlayoutStringResources.RESNotConfiguredToUseMyriadNewsDatabaseText)
        End If

        Try
            ' If no connection matches the SignalR id, the failure shows up as an exception here
            ' or on the next line and is handled by the Catch below.
            Dim c As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            ' The activity timestamp is refreshed before the permission checks, so rejected
            ' requests still count as client activity.
            c.UpdateMessageReceivedDate()

            If Not c.CanRemoteAccessMyriadNews Then
                ___BRDebug.Append("Does not have Myriad News feature", DebugMode.Remote, DebugIndent.None)
                Return New BooleanResult(False, RESStringResources.StationNotEnabledForRemoteMyriadNewsAccessText)
            End If

            If c.MyriadNewsDatabase Is Nothing Then
                Return New BooleanResult(False, PlayoutStringResources.NoNewsDatabaseOpenText)
            End If

            If My.Application.RemoteEditServerSettings.IsLegacyNewsSEDatabase Then
                ___BRDebug.Append("Cannot read News Sources remotely", DebugMode.Remote, DebugIndent.None)
                Return New BooleanResult(False, PlayoutStringResources.CannotReadNewsSourcesRemotelyText)
            End If

            ' TryCast yields Nothing for any other database type, and that case is turned into the
            ' "not a News6 database" failure.
            Dim db As NewsDatabase = TryCast(c.MyriadNewsDatabase, NewsDatabase)
            If db Is Nothing Then
                ___BRDebug.Append("Not a News6 Database", DebugMode.Remote, DebugIndent.None)
                Return New BooleanResult(False, PlayoutStringResources.NotANews6DatabaseText)
            End If

            ' In this branch the deletion is only queued for another consumer, so a True result
            ' means the message was sent, not that the source was removed.
            If RemoteEditEngine.Current.AzureMessagingProvider IsNot Nothing Then
                Dim topic = New TopicStructure(TopicStructure.TopicEnum.NewsSourcesData)
                ' Both options travel as one JSON string, e.g. (True, "a.cfg") becomes
                ' {"Item1":true,"Item2":"a.cfg"}, while the reference goes in SourceReference.
                Dim msg As New NewsMessage With {.SettingsType = NewsMessage.SettingsTypeEnum.NewsSource, .SourceReference = reference, .SourceReferenceString = JsonConvert.SerializeObject(New Tuple(Of Boolean, String)(deleteConfigFile, configFile))}
                Await RemoteEditEngine.Current.AzureMessagingProvider.SendTopicMessageAsync(topic, msg)
            Else


                Dim ret = Await db.DeleteNewsSourceAsync(reference, deleteConfigFile, configFile, True)

                ' In the direct branch the database's boolean outcome is returned as is.
                Return New BooleanResult(ret)
            End If

            Return BooleanResult.TrueResult
        Catch ex As Exception
            ' Any exception, including a failed message send or database delete, is reported with
            ' the connection-not-found text and returned as a failed result that carries the
            ' exception.
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(ex)
        Finally
            ' This exit log runs for every return inside the Try, including the early guard
            ' failures.
            ___BRDebug.ExitMethod2(DebugMode.Remote, "", "DeleteNewsSource", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-News.vb", 1800)
        End Try
    End Function


#End Region

End Class
