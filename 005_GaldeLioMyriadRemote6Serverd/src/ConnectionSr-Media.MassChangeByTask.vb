' Lets a remote client start a mass change of media as a background task and fetch the data that
' fills the mass-change window. Each call finds the caller's RemoteConnection from the SignalR
' connection id and refreshes its last-message date. Starting a change runs in a fixed order:
' check the parameters, create the task, register it with the shared TaskManager, prepare it, then
' start it. If preparing or starting fails, the task is removed again. Errors are reported and
' handed back inside the result object instead of being thrown to the client.
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks
Imports GaldeLio.MyriadDatabaseCore6.Media
Imports GaldeLio.MyriadDatabaseCore6.Media.MassChange

''' <summary>
''' This part of the partial class contains the media-related methods of ConnectionSr.
''' </summary>
Partial Public Class ConnectionSr
  Inherits Hub(Of ICallbackSr)

  ''' <summary>
  ''' Creates a task of the requested type bound to this connection's database location and name,
  ''' user and session, and passes callbackId and autoRemoveOnCompletion through unchanged.
  ''' </summary>
  Private Async Function CreateConnectionMyriadTaskAsync(Of T As MyriadTaskBase)(conn As RemoteConnection, callbackId As Integer, autoRemoveOnCompletion As Boolean) As Task(Of T)
    Return Await RemoteEditEngine.CreateMyriadTaskAsync(Of T)(conn.MyriadDatabase.FileLocations, conn.MyriadDatabase.DatabaseName, conn.MyriadUser, conn.SessionId, callbackId, autoRemoveOnCompletion)
  End Function

#Region "Pre-recorded media"

#Region "Mass-change media"
  ''' <summary>
  ''' Creates, prepares, checks and then starts the mass-change-media task.
  ''' </summary>
  Public Async Function MassChangeMediaByTask(attributesStationId As Integer, params As MassChangeMediaParams, callbackId As Integer) As Task(Of GuidResult) Implements IDatabaseSr.MassChangeMediaByTask
    EnterMethod2(DebugMode.Outgoing)

    Try
      Dim conn = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      conn.UpdateMessageReceivedDate()

      ' The argument fills in params only when params has no station yet. For example, argument 5
      ' with params 0 gives 5, while argument 5 with params 3 keeps 3; a zero or negative argument
      ' is ignored.
      If attributesStationId > 0 AndAlso params.AttributesStationId = 0 Then
        params.AttributesStationId = attributesStationId
      End If

      ' These checks run before any task is created, so if one throws, the Catch handles it and
      ' there is no task to remove.
      CheckCanMassChangeMedia(conn, params)
      MassChangeHelper.ValidateParams(params, True)
      MassChangeHelper.ValidateParamsNotes(params)

      Dim myriadTask As MassChangeMyriadTask = Await CreateConnectionMyriadTaskAsync(Of MassChangeMyriadTask)(conn, callbackId, True)

      'Add to TaskManager and check that we're allowed
      Dim boolResult = Await RemoteEditEngine.Current.TaskManager.AddNewTaskAsync(myriadTask)
      ' If the manager refuses the task, its result goes back to the client and the task is never
      ' prepared.
      If Not boolResult.Result Then Return New GuidResult(boolResult)

      'Prepare the task
      Dim taskParams As New MassChangeMyriadTask.MassChangeTaskParams With {
          .MassChangeParams = params,
          .StationId = conn.StationId
      }

      boolResult = Await myriadTask.PrepareTaskAsync(taskParams, RemoteEditEngine.Current.TaskManager)
      If Not boolResult.Result Then 'If the prepare fails, remove the task
        ' Removing the task stops one that will never run from staying registered in the shared
        ' manager.
        Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(myriadTask.TaskGuid)

        Return New GuidResult(boolResult)
      End If

      'Start the task
      boolResult = myriadTask.StartTask()
      If Not boolResult.Result Then 'If the start fails, remove the task
        Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(myriadTask.TaskGuid)

        Return New GuidResult(boolResult)
      End If

      'Task has started; return reference to the new task
      Return New GuidResult(myriadTask.TaskGuid)
    Catch ex As Exception
      ReportError(Nothing, ex.Message, ex, True, False)
      Return New GuidResult(ex)
    Finally
      ExitMethod2(DebugMode.Outgoing)
    End Try
  End Function

  ''' <summary>
  ''' Gets the information to populate a Mass-Change window.
  ''' </summary>
  Public Async Function ReadMassChangeMediaDisplayInfo(attributesStationId As Integer) As Task(Of ObjectResult(Of MassChangeMediaDisplayInfo)) Implements IDatabaseSr.ReadMassChangeMediaDisplayInfo
    EnterMethod2(DebugMode.Outgoing)

    Try
      Dim conn = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      conn.UpdateMessageReceivedDate()
      If conn.MyriadDatabase Is Nothing Then
        Append("No DB open", DebugMode.Outgoing, DebugIndent.None)
        Return New ObjectResult(Of MassChangeMediaDisplayInfo)(Nothing, My.Resources.PlayoutStringResources.NoDatabaseOpenedText)
      End If

      ' Only a negative station id counts as no station selected, so zero passes this check.
      If conn.StationId < 0 Then
        Append(My.Resources.DatabaseResources.NoStationSelectedText, DebugMode.Outgoing, DebugIndent.None)
        Return New ObjectResult(Of MassChangeMediaDisplayInfo)(Nothing, My.Resources.DatabaseResources.NoStationSelectedText)
      End If

      ' The null-conditional chain treats a missing user, a missing permissions object or missing
      ' media permissions alike as not logged in.
      If conn.MyriadUser?.MyriadPermissions?.MediaItems Is Nothing Then
        Append("Not logged in", DebugMode.Outgoing, DebugIndent.None)
        Return New ObjectResult(Of MassChangeMediaDisplayInfo)(Nothing, My.Resources.GeneralResources.NotLoggedInText)
      End If

      ' A positive attributesStationId overrides the connection's station. Otherwise, for example
      ' with 0, the connection's own station is read.
      Dim result = Await conn.MyriadDatabase.ReadMassChangeMediaDisplayInfoAsync(If(attributesStationId > 0, attributesStationId, conn.StationId))
      Return New ObjectResult(Of MassChangeMediaDisplayInfo)(result)
    Catch ex As Exception
      ReportError(Nothing, "couldn't find connection", ex, True, False)
      Return New ObjectResult(Of MassChangeMediaDisplayInfo)(ex)
    Finally
      ExitMethod2(DebugMode.Outgoing)
    End Try
  End Function
#End Region
#End Region

End Class
