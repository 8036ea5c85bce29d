Imports System.Security.Claims
Imports System.Threading.Tasks
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6.ImporterGroups
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Core

Imports GaldeLio.MyriadRemote6.Serverd.Connections.Api

Namespace Connections.Api

#Region "r0"
  Partial Public Class MediaController
    Inherits System.Web.Http.ApiController
#End Region
#Region "m1"

    ''' <summary> Attempts to import the specified media file (via REST API) </summary>
    <HttpPost>
    <Authorize()>
    <AuthorizeByApiKey(NeedsWritePermission:=True, AllowAccessViaUserToken:=True)>
 public  Async Function ImportMediaFile(<FromBody()> params As MediaImportParams) as Threading.Tasks.Task(of GuidResult)


    ' The counter is bumped before any validation, so calls that are rejected or fail are counted
    ' too.
    SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "ImportMediaFile")

      ' A missing body is refused before anything is logged or any task is created, and before
      ' params is read anywhere else.
      If params is nothing
        Return New GuidResult With {.FailMessage = DatabaseResources.NoParamsSuppliedText}
      End If

      ' When the identity is not a ClaimsIdentity, the whole permission block is skipped and
      ' myriadUser stays Nothing when the task is created below.
      Dim userIdentity = TryCast(User.Identity, ClaimsIdentity)

      Dim uservalidatedByToken As UserValidatedByToken
      Dim myriadUser As MyriadUser = Nothing

      If userIdentity IsNot Nothing Then

        uservalidatedByToken = AuthorizedOpenApiConnections.GetValidatedUserInfo(userIdentity)
        
        myriadUser = uservalidatedByToken?.User?.GetAsMyriadUser

        ' A claims identity that does not resolve to a user is refused here rather than going on
        ' with Nothing.
        If myriadUser Is Nothing Then Return New GuidResult With {.FailMessage = GeneralResources.UserNotAuthenticatedText}

        ' System accounts and users who can edit database settings skip the destination checks;
        ' everyone else must pass the check for the chosen destination range type.
        If Not myriadUser.IsSystemAccount AndAlso Not myriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then

          Dim destinationMediaRangeType As ImporterGroups.GroupSettings.DestinationMediaRangeTypeEnum = params.DestinationMediaRangeType
          
          Select Case destinationMediaRangeType

            Case ImporterGroups.GroupSettings.DestinationMediaRangeTypeEnum.SpecificId
              ' For SpecificId, only a positive id is checked; an id of zero or less skips the
              ' check and the import goes ahead.
              If params.SpecificMediaId > 0 Then
                Dim canEditMediaItem = DbCoreShared.CanEditMediaItem(params.SpecificMediaId, myriadUser)
                If canEditMediaItem = False Then Return New GuidResult With {.FailMessage = String.Format(RemoteResources.UserDoesNotHavePermissionToEditMediaItemValueText, params.SpecificMediaId)}
              End If
            
            Case ImporterGroups.GroupSettings.DestinationMediaRangeTypeEnum.SpecificIds
              ' Only the two end ids are checked, joined with AndAlso, so both must be editable;
              ' for example, range 100 to 199 passes when 100 and 199 are editable, and ids
              ' between them are not checked here.
              Dim canEditMediaItem = DbCoreShared.CanEditMediaItem(params.SpecificMediaRangeStartId, myriadUser) AndAlso DbCoreShared.CanEditMediaItem(params.SpecificMediaRangeEndId, myriadUser)
              If canEditMediaItem = False Then Return New GuidResult With {.FailMessage = RemoteResources.UserDoesNotHavePermissionToEditMediaItemsInRangeText}
            
            Case ImporterGroups.GroupSettings.DestinationMediaRangeTypeEnum.ByType
              ' Look at whether user can edit any media items at all based on their permissions for that media item type
              Dim ranges = RemoteEditEngine.Current.InternalMyriadDatabase.Media.ReadMediaRanges(params.DestinationMediaItemType)

              ' Nothing is refused with its own message; an empty collection instead leaves
              ' canEdit False and is refused by the range permission check below.
              If ranges Is Nothing Then Return New GuidResult With {.FailMessage = String.Format(RemoteResources.NoRangesFoundForSpecifiedDestinationMediaItemTypeText, params.DestinationMediaItemType)}

              Dim canEdit = False

              For Each range In ranges
                ' A range counts when either end id is editable, and the first such range ends the
                ' search; for example, with ranges 1-99 and 100-199 where only 199 is editable,
                ' the second range passes.
                Dim canEditThisRange = DbCoreShared.CanEditMediaItem(range.StartId, myriadUser) OrElse DbCoreShared.CanEditMediaItem(range.EndId, myriadUser)
                If canEditThisRange = True Then
                  canEdit = True
                  Exit For
                End If
              Next
              If canEdit = False Then Return New GuidResult With {.FailMessage = RemoteResources.UserDoesNotHavePermissionToEditMediaItemsInRangeText}
            
            
            ' Any other range type value is refused before a task is created.
            Case Else
              Return New GuidResult With {.FailMessage = String.Format(RemoteResources.NotValidDestinationMediaItemTypeValueText, params.DestinationMediaItemType)}
          
          End Select

        End If

      End If
          
    Try
          
      ' The log entry is written before the task exists, so it appears even when task creation or
      ' startup fails.
      RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.RESTApi, String.Format(RemoteResources.ImportingItemIntoValueViaRESTAPIText, params.SourceLocationDescription, params.DestinationMediaSummary))

      ' The task is created for the validated user, or for Nothing when no claims identity was
      ' found, against the engine's own database and file locations.
      Dim myriadTask = Await RemoteEditEngine.CreateMyriadTaskAsync(Of MyriadDatabaseCore6.ImporterGroupMyriadTask)(RemoteEditEngine.Current.InternalMyriadDatabase.FileLocations, RemoteEditEngine.Current.InternalMyriadDatabase.DatabaseName, myriadUser, Nothing, 0, True)

      myriadTask.CreatorLoginName = "(REST API)"
    
      ' The task is registered with the task manager before it is prepared; a failed registration
      ' is returned as a GuidResult built from that result.
      Dim retBoolean = Await RemoteEditEngine.Current.TaskManager.AddNewTaskAsync(myriadTask)
      
      If retBoolean.Result = False Then Return New GuidResult(retBoolean)

      ' Apply the (group import) parameters to the task
      retBoolean = Await myriadTask.PrepareTaskAsync(New ImporterGroupMyriadTask.ImporterGroupTaskParams With {.Params = params}, RemoteEditEngine.Current.TaskManager)
      
      ' A failed preparation returns here without calling RemoveTaskAsync; only a failed start
      ' below removes the task.
      If retBoolean.Result = False Then Return New GuidResult(retBoolean)

      ' Start the task
      retBoolean = myriadTask.StartTask()
      ' A task that fails to start is removed, so a start failure does not leave it registered in
      ' the task manager.
      If Not retBoolean.Result Then Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(myriadTask.TaskGuid)

      ' On success the caller gets the task GUID of the started import; otherwise it gets the
      ' failed start result.
      Return If(retBoolean.Result, New GuidResult(myriadTask.TaskGuid), New GuidResult(retBoolean))

    Catch ex As Exception
      ' The debug helper's report text becomes the fail message, returned together with the
      ' exception.
      Dim errMsg = ___BRDebug.ReportError("attempting to import using the specified params", ex, True)
      Return New GuidResult(ex) With {.FailMessage = errMsg}
    End Try

End Function
#End Region
#Region "m2"

    ''' <summary> Attempts to copy a single item (no positions) from one media item to another </summary>
    <HttpPost>
    <Authorize()>
    <AuthorizeByApiKey(NeedsWritePermission:=True, AllowAccessViaUserToken:=True)>
    Public Async Function CopyMediaItem(sourceMediaId As Integer, destMediaId As Integer) As Task(Of BooleanResult)

      ' The ids are traced on entry; the permission refusal and the normal exit both close the
      ' trace with ExitMethod2.
      ___BRDebug.EnterMethod2(DebugMode.RestApi, String.Format("from {0} to {1}", sourceMediaId, destMediaId))

      SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "CopyMediaItem")

      Dim userIdentity = TryCast(User.Identity, ClaimsIdentity)

      Dim uservalidatedByToken As UserValidatedByToken
      Dim myriadUser As MyriadUser = Nothing

      If userIdentity IsNot Nothing Then

        uservalidatedByToken = AuthorizedOpenApiConnections.GetValidatedUserInfo(userIdentity)

        myriadUser = uservalidatedByToken?.User?.GetAsMyriadUser

        ' A claims identity that does not resolve to a user is refused before any permission
        ' check.
        If myriadUser Is Nothing Then Return New BooleanResult With {.FailMessage = GeneralResources.UserNotAuthenticatedText}

        ' Check permissions
        If myriadUser.IsSystemAccount = False AndAlso DbCoreShared.CanEditMediaItem(destMediaId, myriadUser, True) = False Then
          ' A copy needs edit permission only on the destination; the source id is not checked.
          ___BRDebug.ExitMethod2(DebugMode.RestApi, "No permission to dest media id")
          Return New BooleanResult With {.FailMessage = RemoteResources.UserDoesNotHavePermissionToEditTheDestinationMediaItemText}
        End If

        ' The validated user is set in the engine's CurrentTaskMyriadUser before CopyItemAsync
        ' runs.
        RemoteEditEngine.Current.CurrentTaskMyriadUser.Value = myriadUser

      End If

      ' Without a claims identity, the copy runs with CurrentTaskMyriadUser left unset by this
      ' method.
      Dim retBoolean = Await RemoteEditEngine.Current.InternalMyriadDatabase.Media.CopyItemAsync(sourceMediaId, destMediaId, Nothing, True)

      ' Reset after the copy, so the user set above does not carry over to later work that reads
      ' CurrentTaskMyriadUser.
      RemoteEditEngine.Current.CurrentTaskMyriadUser.Value = Nothing

      ___BRDebug.ExitMethod2(DebugMode.RestApi, String.Format("Result: {0}", retBoolean))

      ' The copy's result is wrapped in a BooleanResult for the REST reply.
      Return New BooleanResult(retBoolean)

    End Function
#End Region
#Region "m3"

    ''' <summary> Attempts to move a single item (no positions) from one media item to another </summary>
    <HttpPost>
    <Authorize()>
    <AuthorizeByApiKey(NeedsWritePermission:=True, AllowAccessViaUserToken:=True)>
    Public Async Function MoveMediaItem(sourceMediaId As Integer, destMediaId As Integer) As Task(Of BooleanResult)

      ' The ids are traced on entry, as in CopyMediaItem.
      ___BRDebug.EnterMethod2(DebugMode.RestApi, String.Format("from {0} to {1}", sourceMediaId, destMediaId))

      SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "MoveMediaItem")

      Dim userIdentity = TryCast(User.Identity, ClaimsIdentity)

      Dim uservalidatedByToken As UserValidatedByToken
      Dim myriadUser As MyriadUser = Nothing

      If userIdentity IsNot Nothing Then

        uservalidatedByToken = AuthorizedOpenApiConnections.GetValidatedUserInfo(userIdentity)

        myriadUser = uservalidatedByToken?.User?.GetAsMyriadUser

        ' A claims identity that does not resolve to a user is refused before the permission
        ' check.
        If myriadUser Is Nothing Then Return New BooleanResult With {.FailMessage = GeneralResources.UserNotAuthenticatedText}

        ' Check permissions
        If myriadUser.IsSystemAccount = False AndAlso (DbCoreShared.CanEditMediaItem(sourceMediaId, myriadUser, True) = False OrElse DbCoreShared.CanEditMediaItem(destMediaId, myriadUser, True) = False) Then
          ' Unlike a copy, a move needs edit permission on both the source and the destination;
          ' failing either one refuses the call.
          ___BRDebug.ExitMethod2(DebugMode.RestApi, "No permission to dest media id")
          Return New BooleanResult With {.FailMessage = RemoteResources.UserDoesNotHavePermissionToEditSourceOrDestinationMediaItemText}
        End If

        ' The validated user is set for the duration of MoveItemAsync, in the same way as for a
        ' copy.
        RemoteEditEngine.Current.CurrentTaskMyriadUser.Value = myriadUser

      End If

      ' Without a claims identity, the move runs without this method setting
      ' CurrentTaskMyriadUser.
      Dim retBoolean = Await RemoteEditEngine.Current.InternalMyriadDatabase.Media.MoveItemAsync(sourceMediaId, destMediaId, Nothing, True)

      ' Reset after the move, so the user does not carry over to later work.
      RemoteEditEngine.Current.CurrentTaskMyriadUser.Value = Nothing

      ___BRDebug.ExitMethod2(DebugMode.RestApi, String.Format("Result: {0}", retBoolean))

      ' The move's result is wrapped in a BooleanResult for the REST reply.
      Return New BooleanResult(retBoolean)

    End Function
#End Region
#Region "r9"
  End Class
#End Region

End Namespace
