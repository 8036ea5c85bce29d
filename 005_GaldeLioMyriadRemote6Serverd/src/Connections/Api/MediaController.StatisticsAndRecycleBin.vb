' Exposes REST endpoints that read media statistics and total media duration, start a background
' task that downloads and installs a media pack from a URL, and empty the media recycle bin. Each
' endpoint hands its work to the shared remote edit engine's internal database or task manager,
' then turns the returned wrapper into a thrown exception or a result object. Full-detail
' statistics calls are throttled by the _LastFullMediaCountUtc timestamp. The install and recycle
' bin endpoints check the caller's claims-based permissions first, but system accounts skip that
' check.
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Security
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6.CorePermissions
Imports GaldeLio.MyriadDatabaseCore6.MyriadMedia
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Core
Imports System.Web.Http.Description

Namespace Connections.Api
Partial Public Class MediaController
    Inherits ApiController
    <HttpGet>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
    <Route("ReadMediaStatistics")>
    Public Async Function ReadMediaStatistics(fullDetails As Boolean) As Task(Of MediaStatistics)
        ' Only full-detail requests are throttled. For example, a second full request 30 seconds
        ' after the last recorded one is rejected with status 429, and the timestamp is left
        ' unchanged.
        If fullDetails Then
            If _LastFullMediaCountUtc.HasValue Then
                If Date.UtcNow < _LastFullMediaCountUtc.Value.AddMinutes(1.0) Then
                    Throw New HttpResponseException(New Net.Http.HttpResponseMessage(CType(429, Net.HttpStatusCode)) With {.Content = New Net.Http.StringContent(My.Resources.RemoteResources.TooManyRequestsFullDetailsIsLimitedToOneCallPer60SecondsText)})
                End If
            End If
            ' The timestamp is recorded before the database read, so a read that fails or is slow
            ' still uses up the one-minute window.
            _LastFullMediaCountUtc = Date.UtcNow
        End If

        Dim x = Await RemoteEditEngine.Current.InternalMyriadDatabase.Media.ReadMediaStatisticsAsync(fullDetails)
        ' A non-empty failure message is raised as an exception, so the client gets an error
        ' response instead of a partial result. A Nothing wrapper skips this check and yields
        ' Nothing.
        If x?.FailOrExceptionMessage > "" Then Throw New Exception($"{x.FailOrExceptionMessage}")
        Return x?.Result
    End Function
    <HttpGet>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
    <Route("ReadMediaTotalDuration")>
    Public Async Function ReadMediaTotalDuration(includeRecycledMedia As Boolean) As Task(Of TimeSpan)
        ' Each call is counted under the RESTCount metric before the database is queried.
        SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "ReadMediaTotalDuration")

        Dim x = Await RemoteEditEngine.Current.InternalMyriadDatabase.Media.ReadTotalMediaDurationAsync(includeRecycledMedia)
        If x?.FailOrExceptionMessage > "" Then Throw New Exception($"{x.FailOrExceptionMessage}")
        Return x?.Result
    End Function

    <HttpPost>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=True, AllowAccessViaUserToken:=True)>
    <Route("InstallMediaPackFromURL")>
    Public Async Function InstallMediaPackFromURL(url As String) As Task(Of GuidResult)
        Try
            Dim UserClaims = TryCast(User.Identity, Claims.ClaimsIdentity)
            ' If the identity is not claims-based, no permission check runs and the install goes
            ' ahead.
            If UserClaims IsNot Nothing Then

                Dim User = MyriadDatabaseCore6.Connections.AuthorizedOpenApiConnections.GetValidatedUserInfo(UserClaims)?.User?.GetAsMyriadUser
                If User Is Nothing Then Return New GuidResult With {.FailMessage = My.Resources.GeneralResources.UserNotAuthenticatedText}
                ' System accounts are not required to hold the media-pack import permission.
                If User.IsSystemAccount = False Then
                    If Not User.MyriadPermissions.MediaItems.CanImportMediaPacks Then Return New GuidResult With {.FailMessage = My.Resources.RemoteResources.UserDoesNotHavePermissionToImportMediaPacksText}
                End If

            End If

            If String.IsNullOrWhiteSpace(url) Then
                Debug.WriteLine("No URL supplied")
                Return New GuidResult With {.FailMessage = My.Resources.RemoteResources.NoURLSuppliedText}
            End If

            RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.DatabaseTasks, String.Format(My.Resources.RemoteResources.DownloadMediaPackViaRESTAPIText, url))

            ' The task must be created, registered with the task manager, prepared with its
            ' parameters and then started, in that order. A failure at any step returns that
            ' step's result as the GuidResult.
            Dim NewTask = Await RemoteEditEngine.CreateMyriadTaskAsync(Of InstallMediaPackMyriadTask)(RemoteEditEngine.Current.InternalMyriadDatabase.FileLocations, RemoteEditEngine.Current.InternalMyriadDatabase.DatabaseName)
            NewTask.CreatorLoginName = "(REST API)"
            Dim Prepared = Await RemoteEditEngine.Current.TaskManager.AddNewTaskAsync(NewTask)
            If Prepared.Result = False Then
                Return New GuidResult(Prepared)
            End If
            ' These parameters tell the task to download the pack, using the supplied URL as its
            ' location.
            Dim InstallPackParams As New InstallMediaPackMyriadTask.InstallMediaPackTaskParams With {.DownloadMediaPack = True,
                .MediaPackLocation = url}
            Dim Params = Await (NewTask.PrepareTaskAsync(InstallPackParams, RemoteEditEngine.Current.TaskManager))
            If Params.Result = False Then
                Return New GuidResult(Params)
            End If
            Dim startResult = NewTask.StartTask()
            If startResult.Result = True Then

                ' The task's Guid is returned so the caller can follow the task after this request
                ' ends.
                Return New GuidResult(NewTask.TaskGuid)
            Else
                ' A task that was registered but failed to start is removed, so it does not stay
                ' in the task manager.
                Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(NewTask.TaskGuid)
                Return New GuidResult(startResult)
            End If
        Catch ex As Exception
            ' Any exception is reported and returned as a failed GuidResult instead of propagating
            ' to Web API.
            ReportError(ex.Message, ex)
            Return New GuidResult(ex)
        End Try
    End Function

    <HttpGet>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=True, AllowAccessViaUserToken:=True)>
    <Route("EmptyRecycleBin")>
    <ApiExplorerSettings(IgnoreApi:=True)>
    Public Async Function EmptyRecycleBin() As Task(Of BooleanResult)
        ' As with the duration call, the request is counted before any permission check.
        SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "EmptyRecycleBin")

        Dim UserClaims = TryCast(User.Identity, Claims.ClaimsIdentity)

        If UserClaims IsNot Nothing Then
            Dim User = MyriadDatabaseCore6.Connections.AuthorizedOpenApiConnections.GetValidatedUserInfo(UserClaims)?.User?.GetAsMyriadUser
            If User Is Nothing Then Return New BooleanResult With {.FailMessage = My.Resources.GeneralResources.UserNotAuthenticatedText}
            If User.IsSystemAccount = False Then
                'For now empty database permissions will do
                If Not User.MyriadPermissions.General.CanEditDatabaseSettings Then Return New BooleanResult With {.FailMessage = My.Resources.RemoteResources.UserDoesNotHavePermissionToEditDatabaseSettingsSoCannotEmptyRecycleBinText}
            End If
        End If

        ' Whether Azure storage is connected is passed to the cleanup, and its Boolean outcome
        ' becomes the BooleanResult.
        Dim Running As Boolean = Await RemoteEditEngine.Current.InternalMyriadDatabase.Media.CleanupMediaRecycleFolderAsync(AzureStorage.IsConnected, True)
        Return New BooleanResult(Running)
    End Function

End Class
End Namespace
