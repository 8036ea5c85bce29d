' Exposes SignalR hub calls that let a remote client queue a Mixcloud publish of a media item and
' manage item titles. Each call looks up the caller's RemoteConnection from the SignalR connection
' id, does its work against that connection's databases, and wraps any outcome in a result object
' instead of throwing. The Mixcloud call builds a task, prepares it, registers it with the shared
' task manager and then starts it in the background. The item-title calls hand the work to the
' connection's media database and, apart from the insert call's checks, return its result as it
' is.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Logging
Imports GaldeLio.Common6.Media
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6.MyriadNews
Imports GaldeLio.MyriadNewsDatabaseCore6.Producer
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.UDP

Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)

#Region "publishMediaItemToMixcloud"

    ''' <summary>
    ''' Returns the new task's Guid at once, so the client tracks progress by that Guid rather than
    ''' waiting for the publish to finish; every failure path returns Guid.Empty with a message.
    ''' </summary>
    Public Async Function PublishMediaItemToMixcloudByTask(params As GaldeLio.MyriadDatabaseCore6.PublishItemToMixcloudMyriadTask.PublishItemToMixcloudTaskParams) As Task(Of GuidResult)
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", "PublishMediaItemToMixcloudByTask", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Media.vb", 2576)
        Await Task.CompletedTask
        Try
            Dim rConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            ' Marks the connection as active before any checks, so even a call that is refused for
            ' not being logged in counts as traffic from this client.
            rConnection.UpdateMessageReceivedDate()

            ' Both the directory database and the user's directory permissions must be present; a
            ' missing MyriadUser makes the ?. expression Nothing, so that case is refused as well.
            If rConnection.DirectoryDatabase Is Nothing OrElse rConnection.MyriadUser?.DirectoryPermissions Is Nothing Then
                Dim what As String = "Not logged in"
                ___BRDebug.Append(what, DebugMode.Normal, DebugIndent.None)
                Return New GuidResult(Guid.Empty, My.Resources.GeneralResources.NotLoggedInText)
            End If


            Dim ourTask As PublishItemToMixcloudMyriadTask
            ourTask = Await CreateConnectionMyriadTaskAsync(Of PublishItemToMixcloudMyriadTask)(rConnection, 0, True)


            ' With all three flags set, the task manager removes the task however it ends, so
            ' finished tasks don't pile up.
            ourTask.AutoRemoveOnCancelled = True
            ourTask.AutoRemoveOnCompletion = True
            ourTask.AutoRemoveOnFailed = True
            ' The creator's login name and contact reference are copied from the logged-in user
            ' onto the task before it is prepared and added.
            ourTask.CreatorLoginName = rConnection.MyriadUser.LoginName
            ourTask.CreatorContactReference = rConnection.MyriadUser.Reference

            ' Preparation must succeed before the task is added, so a task with bad params never
            ' reaches the task manager.
            Dim prepareResult As BooleanResult = Await ourTask.PrepareTaskAsync(params, RemoteEditEngine.Current.TaskManager)
            If prepareResult.Result = False Then
                Return New GuidResult(Guid.Empty, prepareResult.FailOrExceptionMessage)
            End If

            Dim addResult As BooleanResult = Await RemoteEditEngine.Current.TaskManager.AddNewTaskAsync(ourTask)
            If addResult.Result = False Then
                Return New GuidResult(Guid.Empty, addResult.FailOrExceptionMessage)
            End If

            ' Deliberately not awaited; the task runs on the thread pool while this method returns
            ' the Guid to the client.
            Task.Run(Function() ConnectionSr.DoConnectionTaskAsync(ourTask))
            Return New GuidResult(ourTask.TaskGuid, "")

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            ' Any exception, including one from the connection lookup, becomes a GuidResult built
            ' from that exception rather than reaching the client as a hub error.
            Return New GuidResult(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, "", "PublishMediaItemToMixcloudByTask", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Media.vb", 2639)
        End Try
    End Function


#End Region

#Region "ItemTitles"

    ''' <summary>
    ''' get an item title from the database if it exists, otherwise insert it
    ''' </summary>
    Public Async Function ReadOrInsertItemTitle(itemTitle As String) As Task(Of IntegerResult) Implements IMediaSr.ReadOrInsertItemTitle
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", "ReadOrInsertItemTitle", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Media.vb", 2646)
        Try
            Dim rConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId, True)
            ' Only Nothing is rejected here; an empty string still goes on to the database call.
            If itemTitle Is Nothing Then
                Return New IntegerResult(0, My.Resources.PlayoutStringResources.NoItemTitleSuppliedText)
            End If

            Dim result As Integer = Await rConnection.MyriadDatabase.Media.ReadOrInsertItemTitleAsync(itemTitle, True)
            ' The database call returns the title's id, and any value of zero or less counts as
            ' failure; for example, a returned 0 gives a result of 0 with the failed-to-add
            ' message.
            If result <= 0 Then
                Return New IntegerResult(0, My.Resources.PlayoutStringResources.FailedToAddItemTitleText)
            End If

            Return New IntegerResult(result)

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New IntegerResult(0, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, "", "ReadOrInsertItemTitle", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Media.vb", 2668)
        End Try

    End Function

    Public Async Function ReadAllItemTitles(isInUse As MyriadMedia.MediaFieldInUseEnum) As Task(Of ObjectResult(Of List(Of MyriadMediaEngineCore6.ItemTitleInfo))) Implements IMediaSr.ReadAllItemTitles
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", "ReadAllItemTitles", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Media.vb", 2673)
        Try
            Dim rConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId, True)
            ' The database result is returned unchanged, with no filtering or login check in this
            ' method.
            Return Await rConnection.MyriadDatabase.Media.ReadAllItemTitlesAsync(isInUse)

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of List(Of MyriadMediaEngineCore6.ItemTitleInfo))(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, "", "ReadAllItemTitles", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Media.vb", 2685)
        End Try
    End Function

    Public Async Function ReadIsItemTitleInUse(itemTitleId As Integer) As Task(Of BooleanResult) Implements IMediaSr.ReadIsItemTitleInUse
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", "ReadIsItemTitleInUse", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Media.vb", 2690)
        Try
            Dim rConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId, True)

            ' A failure inside the lookup reaches the catch below and is returned as False, so a
            ' False result alone does not prove the title is unused.
            Return Await rConnection.MyriadDatabase.Media.ReadIsItemTitleInUseAsync(itemTitleId)

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New BooleanResult(False, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, "", "ReadIsItemTitleInUse", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Media.vb", 2702)
        End Try
    End Function
#End Region


End Class
