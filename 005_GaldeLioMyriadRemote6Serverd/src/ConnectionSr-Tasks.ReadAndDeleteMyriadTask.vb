' Exposes three SignalR calls that let a logged-in remote client read a Myriad task by reference
' or by GUID, or delete one by reference. Each call follows the same path: find the caller's
' RemoteConnection from the SignalR connection id, mark it as recently active, then check login,
' then the edit-database-settings permission, then the input, before handing off to the
' connection's MyriadTasksStorage. Every failure comes back as a result object carrying a
' localised or exception message instead of an exception, and each call is bracketed by debug
' enter and exit tracing.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RESCommands
Imports GaldeLio.MyriadPlayoutCore6.Events
Imports GaldeLio.MyriadPlayoutCore6.Messages
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.EventArgs
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadRemote6.Core.Serialisation
Imports GaldeLio.MyriadRemote6.Core.SignalRObjects.Dtos
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports Newtonsoft.Json

Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)

#Region "MyriadTasks"


    ''' <summary>
    ''' Returns the storage layer's result unchanged once all checks pass; every earlier rejection
    ''' returns a result with no task and an explanatory message.
    ''' </summary>
    Public Async Function ReadMyriadTaskByReference(reference As Integer) As Task(Of ObjectResult(Of MyriadTaskInfo)) Implements ITasksSr.ReadMyriadTaskByReference

        Dim mode As DebugMode = DebugMode.Information
        ___BRDebug.EnterMethod2(mode, "", "ReadMyriadTaskByReference", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Tasks.vb", 526)

        ' Awaiting an already-completed task carries on synchronously, so the checks below run
        ' straight away on the calling thread.
        Await Task.CompletedTask
        Try
            ' Context.ConnectionId identifies the SignalR client, so each caller sees only its own
            ' session's database and user. If the lookup yields Nothing, the next line throws and
            ' the Catch turns that into a failed result.
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            ' The null-conditional makes a missing MyriadUser count as not logged in. This also
            ' keeps the permission check below from dereferencing a null user.
            If connection.DirectoryDatabase Is Nothing OrElse connection.MyriadUser?.DirectoryPermissions Is Nothing Then
                ___BRDebug.Append("Not logged in", DebugMode.Information, DebugIndent.None)
                Return New ObjectResult(Of MyriadTaskInfo)(Nothing, GeneralResources.NotLoggedInText)
            End If

            ' Reading tasks is gated on the edit-database-settings permission, the same one the
            ' delete call uses.
            If Not connection.MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
                ___BRDebug.Append("User does not have permissions", DebugMode.Information, DebugIndent.None)
                Return New ObjectResult(Of MyriadTaskInfo)(Nothing, TaskResources.CanOnlyReadTasksIfHaveEditDatabaseSettingsPermissionText)
            End If

            ' Only positive references reach storage. For example, 0 or -3 return
            ' InvalidReferenceErrorText without a database call.
            If reference <= 0 Then
                ___BRDebug.Append("Invalid reference", DebugMode.Information, DebugIndent.None)
                Return New ObjectResult(Of MyriadTaskInfo)(Nothing, GeneralResources.InvalidReferenceErrorText)
            End If

            ' Whatever success flag, task or message storage produces is passed straight back to
            ' the client.
            Return Await connection.MyriadDatabase.MyriadTasksStorage.ReadMyriadTaskAsync(reference)

        Catch ex As Exception
            ' Any exception, including one from the lookup or from storage, is logged and returned
            ' as a result carrying its message, so nothing is thrown back through SignalR.
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of MyriadTaskInfo)(Nothing, ex.Message)
        Finally
            ' Finally runs on every exit path, including the early returns and the Catch, so each
            ' EnterMethod2 is matched by an exit trace.
            ___BRDebug.ExitMethod2(DebugMode.Information, "", "ReadMyriadTaskByReference", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Tasks.vb", 561)
        End Try

    End Function

    ''' <summary>
    ''' Same sequence as the reference lookup, but keyed by a GUID.
    ''' </summary>
    Public Async Function ReadMyriadTaskByGuid(guid As Guid) As Task(Of ObjectResult(Of MyriadTaskInfo)) Implements ITasksSr.ReadMyriadTaskByGuid

        Dim mode As DebugMode = DebugMode.Information
        ___BRDebug.EnterMethod2(mode, "", "ReadMyriadTaskByGuid", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Tasks.vb", 568)

        Await Task.CompletedTask
        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            If connection.DirectoryDatabase Is Nothing OrElse connection.MyriadUser?.DirectoryPermissions Is Nothing Then
                ___BRDebug.Append("Not logged in", DebugMode.Information, DebugIndent.None)
                Return New ObjectResult(Of MyriadTaskInfo)(Nothing, GeneralResources.NotLoggedInText)
            End If

            If Not connection.MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
                ___BRDebug.Append("User does not have permissions", DebugMode.Information, DebugIndent.None)
                Return New ObjectResult(Of MyriadTaskInfo)(Nothing, TaskResources.CanOnlyReadTasksIfHaveEditDatabaseSettingsPermissionText)
            End If

            ' A default, unset Guid is rejected before storage is queried.
            If guid.Equals(Guid.Empty) Then
                ___BRDebug.Append("Invalid GUID", DebugMode.Information, DebugIndent.None)
                Return New ObjectResult(Of MyriadTaskInfo)(Nothing, GeneralResources.InvalidGUIDErrorText)
            End If

            Return Await connection.MyriadDatabase.MyriadTasksStorage.ReadMyriadTaskAsync(guid)

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of MyriadTaskInfo)(Nothing, ex.Message)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Information, "", "ReadMyriadTaskByGuid", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Tasks.vb", 601)
        End Try

    End Function

    ''' <summary>
    ''' Deletes by reference under the same login, permission and input checks, and reports the
    ''' outcome as a BooleanResult rather than a task object.
    ''' </summary>
    Public Async Function DeleteMyriadTask(reference As Integer) As Task(Of BooleanResult) _
        Implements ITasksSr.DeleteMyriadTask

        Dim mode As DebugMode = DebugMode.Information
        ___BRDebug.EnterMethod2(mode, "", "DeleteMyriadTask", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Tasks.vb", 608)

        ' The metric is recorded before any checks, so rejected and failed delete attempts are
        ' counted too.
        _Metrics.TrackEvent("DeleteMyriadTask")

        Await Task.CompletedTask
        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            If connection.DirectoryDatabase Is Nothing OrElse connection.MyriadUser?.DirectoryPermissions Is Nothing Then
                ___BRDebug.Append("Not logged in", DebugMode.Information, DebugIndent.None)
                Return New BooleanResult(False, GeneralResources.NotLoggedInText)
            End If

            If Not connection.MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
                ___BRDebug.Append("User does not have permissions", DebugMode.Information, DebugIndent.None)
                Return _
                    New BooleanResult(False,
                                      PlayoutStringResources.CanOnlyDeleteTasksIfHaveEditDatabaseSettingsPermissionText)
            End If

            ' Non-positive references return False with InvalidReferenceErrorText, so only a
            ' reference of 1 or more can trigger a deletion.
            If reference <= 0 Then
                ___BRDebug.Append("Invalid reference", DebugMode.Information, DebugIndent.None)
                Return New BooleanResult(False, GeneralResources.InvalidReferenceErrorText)
            End If

            ' The storage call decides whether anything was actually deleted; its BooleanResult is
            ' returned as is.
            Return Await connection.MyriadDatabase.MyriadTasksStorage.DeleteMyriadTaskAsync(reference)

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            ' A caught exception turns into False plus the exception message, keeping the same
            ' result shape as the validation failures.
            Return New BooleanResult(False, ex.Message)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Information, "", "DeleteMyriadTask", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Tasks.vb", 642)
        End Try

    End Function





#End Region


End Class
