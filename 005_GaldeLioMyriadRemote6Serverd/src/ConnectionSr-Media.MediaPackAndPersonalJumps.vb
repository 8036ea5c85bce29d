' Serves a remote client's requests to install a media pack from a URL as a background task, read
' news story categories and read the user's media-wall jump items. Each method first finds the
' caller's connection from the hub context and refreshes its last-message date. Each then returns
' a result object that carries either data or a failure message, and an exception is reported and
' wrapped in that object rather than thrown. Installing follows a fixed order: create the task,
' register it with the task manager, prepare it, then start it. If preparing or starting fails,
' the task is taken out of the manager again.
Imports System.Web.Http
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Media
Imports GaldeLio.MyriadDatabaseCore6.Media.Jump
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.ExceptionHandling
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports GaldeLio.SmoothStream6

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

    ''' <summary>
    ''' On success this returns the task's Guid, which the client can use to follow the task after
    ''' this call returns. Three checks come first, in this order: a blank URL, no logged-in user,
    ''' then no media-pack import permission. Each of them returns a failure before anything is
    ''' logged or queued.
    ''' </summary>
    Public Async Function InstallMediaPackFromURLByTask(startMediaId As Integer, url As String, attributesStationId As Integer, callbackId As Integer) As Task(Of GuidResult) Implements IConnectionSr.InstallMediaPackFromURLByTask

        Try

            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            If String.IsNullOrWhiteSpace(url) Then
                Debug.Append("No URL supplied")
                Return New GuidResult With {.FailMessage = My.Resources.RemoteResources.NoURLSuppliedText}
            End If

            If connection.MyriadUser Is Nothing Then
                Return New GuidResult With {.FailMessage = My.Resources.PlayoutStringResources.UserNotLoggedInText}
            End If

            If connection.MyriadUser.MyriadPermissions.MediaItems.CanImportMediaPacks = False Then
                Debug.Append("Does not have CanImportMediaPacks permission")
                Return New GuidResult With {.FailMessage = My.Resources.PlayoutStringResources.NoPermissionToImportMediaPacksText}
            End If

            connection.AddToLog(String.Format(My.Resources.PlayoutStringResources.DownloadMediaPackFromValueText, url))

            ' The task is created for this connection and the client's callbackId.
            Dim task As InstallMediaPackMyriadTask = Await CreateConnectionMyriadTaskAsync(Of InstallMediaPackMyriadTask)(connection, callbackId, True)
            ' Registering comes before preparing, so a failure here leaves nothing to remove.
            Dim response As BooleanResult = Await RemoteEditEngine.Current.TaskManager.AddNewTaskAsync(task)
            If response.Result = False Then

                Return New GuidResult(response)

            Else

                ' These parameters mark the pack as one to download, with the URL as its location.
                Dim mediaPackTaskParams As New InstallMediaPackMyriadTask.InstallMediaPackTaskParams With {.DownloadMediaPack = True, .MediaPackLocation = url}

                'This handles checking the structure etc and adding the tracks required
                response = Await task.PrepareTaskAsync(mediaPackTaskParams, RemoteEditEngine.Current.TaskManager)

                If response.Result = False Then

                    ' Removing the task here keeps a task that failed to prepare out of the
                    ' manager.
                    Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(task.TaskGuid)
                    Return New GuidResult(response)

                Else

                    ' Only the result of StartTask decides whether the Guid or the failure goes
                    ' back to the client.
                    response = task.StartTask()

                    If response.Result Then
                        Return New GuidResult(task.TaskGuid)
                    Else
                        Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(task.TaskGuid)
                        Return New GuidResult(response)
                    End If

                End If

            End If

        Catch ex As Exception
            ' Any exception, including one from the connection lookup, becomes a failed
            ' GuidResult.
            Debug.ReportError(ex.Message, ex)
            Return New GuidResult(ex)
        End Try

    End Function

    ''' <summary>
    ''' Feature access is checked before the news database is checked for, and the database's own
    ''' result is returned unchanged.
    ''' </summary>
    Public Async Function ReadNewsStoryCategories() As Task(Of ObjectResult(Of List(Of Category)))

        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            If connection.CanRemoteAccessMyriadNews = False Then
                Debug.Append("Does not have Myriad News feature")
                Return New ObjectResult(Of List(Of Category))(Nothing, My.Resources.RESStringResources.StationNotEnabledForRemoteMyriadNewsAccessText)
            End If

            If connection.MyriadNewsDatabase Is Nothing Then
                Return New ObjectResult(Of List(Of Category))(Nothing, My.Resources.PlayoutStringResources.NoNewsDatabaseOpenText)
            End If

            Return Await connection.MyriadNewsDatabase.ReadStoryCategoriesAsync()

        Catch ex As Exception
            ' The report uses the couldn't-find-connection text whatever the exception was.
            Debug.ReportError(My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of List(Of Category))(ex)
        End Try

    End Function

    Public Async Function ReadPersonalMediaJumps() As Task(Of ObjectResult(Of List(Of MediaJumpItem))) Implements IConnectionSr.ReadPersonalMediaJumps
        ' The only await is on an already-completed task, so the rest of the method runs
        ' synchronously.
        Await Task.CompletedTask
        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            With connection

                If .MyriadUser Is Nothing Then
                    Return New ObjectResult(Of List(Of MediaJumpItem))(Nothing, My.Resources.PlayoutStringResources.UserNotLoggedInText)
                Else
                    Dim jumpSet As New MediaItemJumpSet(DbCoreShared.MediaItemJumpSetTypeEnum.MediaWall)
                    ' For example, a base directory of D:\Media gives D:\Media\MediaWall, and the
                    ' set is loaded from JumpSets.xml in that folder.
                    Dim jumpSetFolder As String = .MyriadUser.Preferences.MediaItems.BaseDirectory & "\MediaWall"
                    ' The folder is created before the load, so the path to the file exists.
                    CreateDirectory(jumpSetFolder)
                    Dim fileName As String = System.IO.Path.Combine(jumpSetFolder, "JumpSets.xml")
                    jumpSet.LoadFromFile(fileName)

                    Dim result As New List(Of MediaJumpItem)
                    ' Only entries that hold a JumpItem are copied. Empty slots are dropped, and
                    ' an absent Items list gives an empty list rather than a failure.
                    If jumpSet?.Items IsNot Nothing Then
                        For Each jumpItem In jumpSet.Items
                            If jumpItem.JumpItem IsNot Nothing Then
                                result.Add(jumpItem.JumpItem)
                            End If
                        Next
                    End If
                    Return New ObjectResult(Of List(Of MediaJumpItem))(result)
                End If
            End With

        Catch ex As Exception
            ' The error is reported as fatal, and its returned message goes back to the client
            ' together with the exception.
            Dim message As String = Debug.ReportError("couldn't find connection", ex, FatalError:=True)
            Return New ObjectResult(Of List(Of MediaJumpItem))(message, ex)
        End Try

    End Function

End Class
