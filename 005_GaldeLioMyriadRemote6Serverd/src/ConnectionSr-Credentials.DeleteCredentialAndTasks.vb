' Server-side hub calls that delete a stored credential and list, write or purge scheduled tasks
' for whichever remote connection makes the call. Each call finds its connection from the SignalR
' connection id, records that a message arrived, checks login and the CanEditDatabaseSettings
' permission, and only then hands the work to the connection's database storage or to the shared
' task manager. Failures are returned to the client as result objects carrying a fail message, not
' as exceptions. The Finally blocks pair every DebugEnterMethod with a DebugExitMethod, including
' early returns.
Option Explicit On
Option Strict On

Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.AppLogItemStruct
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports Microsoft.AspNet.SignalR
Imports RESStringResources = GaldeLio.MyriadRemote6.Serverd.My.Resources.RESStringResources
Imports RemoteResources = GaldeLio.MyriadRemote6.Serverd.My.Resources.RemoteResources
Imports DatabaseResources = GaldeLio.MyriadRemote6.Serverd.My.Resources.DatabaseResources
Imports TaskResources = GaldeLio.MyriadRemote6.Serverd.My.Resources.TaskResources
Imports GeneralResources = GaldeLio.MyriadRemote6.Serverd.My.Resources.GeneralResources
Imports CommandResources = GaldeLio.MyriadRemote6.Serverd.My.Resources.CommandResources

Partial Public Class ConnectionSr
  Inherits Hub(Of ICallbackSr)
  Implements ICredentialsSr, ITasksSr

#Region "SignalR"

#Region "Client Subscription"

#End Region

#Region "Server calls"

#Region "Data"

#Region "Credentials"

  ''' <summary>
  ''' Deletes the credential with the given reference. The checks run in a fixed order and the first
  ''' one that fails decides the message: remote administration enabled, then a logged-in user with
  ''' general permissions, then CanEditDatabaseSettings.
  ''' </summary>
  Async Function DeleteCredential(reference As Integer) As Task(Of BooleanResult) Implements ICredentialsSr.DeleteCredential
    Const METHOD_NAME As String = NameOf(DeleteCredential)

    DebugEnterMethod()

    Try

      Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      With remoteConnection
        .UpdateMessageReceivedDate()

        If Not .CanRemoteAdminister Then
          ' Only this rejection is written to the connection's own log. The other refusals in this
          ' method go only to the debug trace.
          .AddToLog(RESStringResources.RejectedDeletingCredentialRemoteAdministrationNotEnabledText, SourceTypeEnum.Engine, LoggingLevelEnum.Normal)

          Return New BooleanResult With {.FailMessage = RemoteResources.RemoteAdminFeaturesNotEnabledErrorText}
        End If

        ' The null-conditional chain treats a missing user, missing permissions or missing general
        ' permissions all as "not logged in".
        If .MyriadUser?.MyriadPermissions?.General Is Nothing Then Return New BooleanResult With {.FailMessage = GeneralResources.NotLoggedInText}

        If Not .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
          Const debugString = "Doesn't have CanEditDatabaseSettings permissions"
          DebugAppend(debugString)

          Return New BooleanResult With {.FailMessage = DatabaseResources.UserNotAuthorisedToDeleteCredentialsErrorText}
        End If

        ' The storage result is passed back unchanged, so its success flag and fail message reach
        ' the client as the storage set them.
        Dim result = Await .MyriadDatabase.CredentialsStorage.DeleteCredentialAsync(reference)

        DebugAppend($"Result {result}")

        Return result
      End With

    Catch ex As Exception
      ' Any exception raised in the Try block, whether from the lookup or from the storage call,
      ' is reported under this message and turned into a failed BooleanResult.
      ReportError("couldn't find connection", ex)

      Return New BooleanResult(ex)
    Finally
      DebugExitMethod()
    End Try

  End Function

#End Region

#End Region

#Region "Tasks"

  ''' <summary>
  ''' Clears finished tasks through RemoteEditEngine.Current.TaskManager, which is shared by all
  ''' connections, rather than through the caller's own database. The connection is used only for
  ''' the login and permission checks.
  ''' </summary>
  Async Function RemoveAllFinishedTasks() As Task(Of BooleanResult) Implements ITasksSr.RemoveAllFinishedTasks
    Const METHOD_NAME As String = NameOf(RemoveAllFinishedTasks)

    DebugEnterMethod()

    ' This method has no other await, so this line lets the Async function complete synchronously.
    Await Task.CompletedTask

    Try

      Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      With remoteConnection
        .UpdateMessageReceivedDate()

        ' Login here means that a directory database and directory permissions are both present.
        ' This is a different test from the one DeleteCredential uses.
        If .DirectoryDatabase Is Nothing OrElse .MyriadUser?.DirectoryPermissions Is Nothing Then
          DebugAppend("Not logged in")
          Return New BooleanResult(False, GeneralResources.NotLoggedInText)
        End If

        If Not .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
          Const debugString = "User does not have permissions"
          DebugAppend(debugString)

          Return New BooleanResult(False, TaskResources.CanOnlyWriteTasksIfHaveEditDatabaseSettingsPermissionText)
        End If

      End With

      ' Reached only when both checks pass, because each failure returns from inside the With
      ' block. The task manager's return value is wrapped as the result.
      Return New BooleanResult(RemoteEditEngine.Current.TaskManager.RemoveAllFinishedTasks)

    Catch ex As Exception
      ReportError(context:=Nothing, exToLog:=ex, message:=RESStringResources.CouldntFindConnectionErrorText)

      Return New BooleanResult(ex)
    Finally
      DebugExitMethod()
    End Try

  End Function

  ''' <summary>
  ''' Returns the stored task list for the given read parameters. Every failure returns Nothing as
  ''' the list, together with a fail message.
  ''' </summary>
  Async Function ReadAllMyriadTasks(params As MyriadTaskStorage.ReadAllTaskParams) As Task(Of ObjectResult(Of List(Of MyriadTaskInfo))) Implements ITasksSr.ReadAllMyriadTasks
    Const METHOD_NAME As String = NameOf(ReadAllMyriadTasks)

    DebugEnterMethod()

    Await Task.CompletedTask

    Try

      Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

      With remoteConnection
        .UpdateMessageReceivedDate()

        ' Null params are rejected before login is checked, so even a caller who is not logged in
        ' gets the no-params message.
        If params Is Nothing Then
          DebugAppend("No params specified")
          Return New ObjectResult(Of List(Of MyriadTaskInfo))(Nothing, failMessage:=CommandResources.NoParamsSpecifiedErrorText)
        End If

        If .DirectoryDatabase Is Nothing OrElse .MyriadUser?.DirectoryPermissions Is Nothing Then
          DebugAppend("Not logged in")
          Return New ObjectResult(Of List(Of MyriadTaskInfo))(Nothing, failMessage:=GeneralResources.NotLoggedInText)
        End If

        If Not .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
          Const debugString = "User does not have permissions"
          DebugAppend(debugString)

          Return New ObjectResult(Of List(Of MyriadTaskInfo))(Nothing, failMessage:=TaskResources.CanOnlyReadTasksIfHaveEditDatabaseSettingsPermissionText)
        End If

        Dim result = Await .MyriadDatabase.MyriadTasksStorage.ReadAllMyriadTasksAsync(params)

        Return result
      End With

    Catch ex As Exception
      ReportError(context:=Nothing, exToLog:=ex, message:=RESStringResources.CouldntFindConnectionErrorText)

      Return New ObjectResult(Of List(Of MyriadTaskInfo))(Nothing, failMessage:=ex.Message)
    Finally
      DebugExitMethod()
    End Try

  End Function

  ''' <summary>
  ''' Validates a task and saves it. Every refusal returns 0 with a message, and the first failing
  ''' check wins, in this order: login, permission, null task, ParamsString, Title, SchedulePattern.
  ''' </summary>
  Async Function WriteMyriadTask(taskInfo As MyriadTaskInfo) As Task(Of IntegerResult) Implements ITasksSr.WriteMyriadTask
    Const METHOD_NAME As String = NameOf(WriteMyriadTask)

    DebugEnterMethod()

    ' NewTask is recorded as "True" only for a non-null task whose Reference is 0. For example,
    ' Reference 0 gives "True", Reference 17 gives "False", and a null task gives "False" with a
    ' null TaskType.
    Dim properties As New Dictionary(Of String, String) From {
      {"TaskType", taskInfo?.TaskType},
      {"NewTask", CType(taskInfo IsNot Nothing AndAlso taskInfo.Reference = 0, String)}
    }

    ' The event is tracked before any validation, so calls that are later refused are counted too.
    _Metrics.TrackEvent(METHOD_NAME, properties, Nothing)

    Await Task.CompletedTask

    Try

      Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      With remoteConnection
        .UpdateMessageReceivedDate()

        If .DirectoryDatabase Is Nothing OrElse .MyriadUser?.DirectoryPermissions Is Nothing Then
          DebugAppend("Not logged in")
          Return New IntegerResult(0, failMessage:=GeneralResources.NotLoggedInText)
        End If

        If Not .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
          Const debugString = "User does not have permissions"
          DebugAppend(debugString)

          Return New IntegerResult(0, failMessage:=TaskResources.CanOnlyWriteTasksIfHaveEditDatabaseSettingsPermissionText)
        End If

        ' This check comes after the login and permission checks, so an unauthorised caller
        ' sending a null task gets the permission message instead.
        If taskInfo Is Nothing Then
          Const debugString = "No Task specified"
          DebugAppend(debugString)

          Return New IntegerResult(0, failMessage:=TaskResources.NoTaskSpecifiedErrorText)
        End If

        ' The three text checks treat empty and whitespace-only strings the same as Nothing.
        If String.IsNullOrWhiteSpace(taskInfo.ParamsString) Then
          Const debugString = "Task has no ParamsString"
          DebugAppend(debugString)

          Return New IntegerResult(0, failMessage:=CommandResources.TaskHasNoParamsStringText)
        End If

        If String.IsNullOrWhiteSpace(taskInfo.Title) Then
          Const debugString = "Task has no Title"
          DebugAppend(debugString)

          Return New IntegerResult(0, failMessage:=TaskResources.TaskHasNoTitleErrorText)
        End If

        If String.IsNullOrWhiteSpace(taskInfo.SchedulePattern) Then
          Const debugString = "Task has no Schedule Pattern"
          DebugAppend(debugString)

          Return New IntegerResult(0, failMessage:=TaskResources.TaskHasNoSchedulePatternErrorText)
        End If

        Dim result = Await .MyriadDatabase.MyriadTasksStorage.WriteMyriadTaskAsync(taskInfo)

        Return result
      End With

    Catch ex As Exception
      ReportError(context:=Nothing, exToLog:=ex, message:=RESStringResources.CouldntFindConnectionErrorText)

      ' Unlike DeleteCredential, the exception's text is sent to the client as the fail message.
      Return New IntegerResult(0, failMessage:=ex.Message)
    Finally
      DebugExitMethod()
    End Try

  End Function
#End Region

#End Region

#End Region


End Class
