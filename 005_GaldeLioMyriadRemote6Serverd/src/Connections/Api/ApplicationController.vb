' Exposes Web API endpoints for reading the server's status and diagnostics, plus two control
' actions: a key-checked shutdown request and a broadcast asking listeners to reload settings.
' Several endpoints read shared runtime state through RemoteEditEngine.Current, such as active
' connections, database file locations, settings and the Azure messaging provider. Failures are
' handled per endpoint: some return a result object carrying a fail message or exception, some
' return Nothing, and some raise an HTTP 500 response whose body is the reported error text.
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Description
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.CoreClasses
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Core

Namespace Connections.Api
    Public Class ApplicationController
        Inherits ApiController

#Region "Status and diagnostics"

        ''' <summary>
        ''' Counts all active connections and, only when the News feature is enabled, those with a
        ''' news database attached. Otherwise the news count is not assigned here. Any exception
        ''' comes back as a status object holding a fail message and the exception rather than as an
        ''' HTTP error.
        ''' </summary>
        <HttpGet, Authorize, AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
        Public Function GetStatus() As ApplicationStatus
            Try
                Dim status As New ApplicationStatus
                status.InitialiseProperties()
                Dim [rem] = RemoteEditEngine.Current
                status.CurrentConnectionsCount = [rem].ActiveConnections.Count
                If [rem].EnabledFeatures.News Then
                    status.CurrentNewsConnectionsCount = [rem].ActiveConnections.Where(
                                                            Function(a)
                                                                ' For example, 5 active connections where 2 have a
                                                                ' news database give counts of 5 and 2.
                                                                Return a.MyriadNewsDatabase IsNot Nothing
                                                            End Function).Count
                End If
                [rem] = Nothing
                Return status
            Catch ex As Exception
                Return New ApplicationStatus(My.Resources.RESStringResources.CouldNotReadAppStatusText, ex)
            End Try
        End Function

        ''' <summary>
        ''' Takes the assembly version from application info, and the product and file versions from
        ''' the resource assembly's file. On failure it reports the error and returns Nothing rather
        ''' than a result carrying a fail message.
        ''' </summary>
        <HttpGet, Authorize, AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
        Public Function GetVersion() As ObjectResult(Of ApplicationVersion)
            Try
                Dim info = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Windows.Application.ResourceAssembly.Location)
                Dim version = New ApplicationVersion
                version.AssemblyVersion = My.Application.Info.Version
                version.InformationVersion = info.ProductVersion
                version.FileVersion = info.FileVersion
                Return New ObjectResult(Of ApplicationVersion)(version)
            Catch ex As Exception
                ReportError("failed to return version", ex, True)
                Return Nothing
            End Try
        End Function

        <HttpGet, Authorize, AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
        Public Function GetProfileName() As StringResult
            ' The null-conditional chain means a missing application or settings object yields a
            ' StringResult holding Nothing instead of throwing.
            Return New StringResult(My.Application?.SharedSettings?.ProfileName)
        End Function

        ''' <summary>
        ''' Reports free, used and total space for the drive holding the database data files and for
        ''' the drive holding the staging directory. If both live on one drive, the two sets of
        ''' figures match. There is no Try block, so exceptions propagate to the caller.
        ''' </summary>
        <HttpGet, Authorize, AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
        Public Function GetStorageInfo() As IConnectionSr.StorageResults
            Dim datadrive = GetDriveSpace(RemoteEditEngine.Current.InternalMyriadDatabase.FileLocations.Data)
            Dim stagingdrive = GetDriveSpace(RemoteEditEngine.Current.RESSettings.StagingDirectory)
            Dim result As New IConnectionSr.StorageResults With {.FreeDataSpace = datadrive.FreeSpace, .UsedDataSpace = datadrive.GetUsedSpace, .TotalDataSpace = datadrive.TotalSpace, .FreeStagingSpace = stagingdrive.FreeSpace, .UsedStagingSpace = stagingdrive.GetUsedSpace, .TotalStagingSpace = stagingdrive.TotalSpace}
            ' The maximum media storage duration is filled in only while Azure storage is
            ' connected and is otherwise left at its default.
            If AzureMethods.AzureStorage.IsConnected Then
                result.MaxMediaStorageDuration = AzureMethods.AzureStorage.CurrentSettings.MaxMediaStorageDuration
            End If
            Return result
        End Function

        <HttpGet, Authorize, AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
        Public Function GetAllFilesInfoInStaging() As ObjectResult(Of List(Of IConnectionSr.StagedFileInfo))
            ' The user and permission checks run only for a ClaimsIdentity; any other identity
            ' type skips them and goes straight to listing.
            Dim cp As System.Security.Claims.ClaimsIdentity = TryCast(Me.User.Identity, System.Security.Claims.ClaimsIdentity)

            'Obtain user details from claims object
            If cp IsNot Nothing Then
                Dim validatedUser = AuthorizedOpenApiConnections.GetValidatedUserInfo(cp)?.User?.GetAsMyriadUser()
                If validatedUser Is Nothing Then Return New ObjectResult(Of List(Of IConnectionSr.StagedFileInfo)) With {.FailMessage = My.Resources.GeneralResources.UserNotAuthenticatedText}
                'Is the user allowed to edit database settings? only then allowing the staging directory to be listed
                If Not validatedUser.MyriadPermissions.General.CanEditDatabaseSettings Then Return New ObjectResult(Of List(Of IConnectionSr.StagedFileInfo)) With {.FailMessage = My.Resources.RemoteResources.NeedPermissionToEditDatabaseSettingsToCallMethodErrorText}
            End If
            ' Path.Combine with a single argument returns that path unchanged.
            Dim stagingDir = IO.Path.Combine(My.Application.RemoteEditServerSettings.StagingDirectory)
            ' Only a valid directory is listed; every other check result falls through to the
            ' empty result at the end.
            Select Case CheckDirectoryIsValid(stagingDir, True)
                Case CheckDirectoryResultsEnum.IsValid
                    Try
                        ' The search covers all subdirectories but keeps only file names, so
                        ' same-named files in different folders appear as separate entries with
                        ' identical names.
                        Dim lst1 = IO.Directory.GetFiles(stagingDir, "*.*", IO.SearchOption.AllDirectories).ToList
                        Dim lst = lst1.Select(Function(f) New IConnectionSr.StagedFileInfo With {.Filename = System.IO.Path.GetFileName(f), .Size = GetFileLength(f)}).ToList
                        Return New ObjectResult(Of List(Of IConnectionSr.StagedFileInfo))(lst)
                    Catch ex As Exception
                        ReportError("failed to list staged files", ex, True)
                        Return New ObjectResult(Of List(Of IConnectionSr.StagedFileInfo))(ex)
                    End Try
            End Select
            ' Reached when the directory check is not IsValid; no fail message is set here.
            Return New ObjectResult(Of List(Of IConnectionSr.StagedFileInfo))
        End Function

        ''' <summary>
        ''' Adds connection counts to the base status. The constructors pass the exception and fail
        ''' message to the base so a failed read can still be returned as a normal body.
        ''' </summary>
        Public Class ApplicationStatus
            Inherits ApplicationStatusBase

            Public Sub New()
            End Sub
            Public Sub New(ex As Exception)
                MyBase.New(ex)
            End Sub

            Public Sub New(failMessage As String, ex As Exception)
                MyBase.New(failMessage, ex)
            End Sub

            Public Property CurrentConnectionsCount As Integer
            Public Property CurrentNewsConnectionsCount As Integer
        End Class

#End Region

#Region "Application control"

        ''' <summary>
        ''' Has no Authorize attribute, accepts GET and POST, and is hidden from API explorer. The
        ''' request is accepted when the key equals the launch validation key or is one of the write
        ''' authorization API keys.
        ''' </summary>
        <HttpPost, HttpGet, ApiExplorerSettings(IgnoreApi:=True)>
        Public Async Function RequestShutdown(validationKey As String) As Task(Of BooleanResult)
            If String.Equals(My.Application.LaunchValidationKey, validationKey) Then
                Append("validationKey matches LaunchValidationKey", DebugMode.Verbose, DebugIndent.None)
            ElseIf AuthorizeByApiKeyAttribute.WriteAuthorizationApiKeys.Contains(validationKey) Then
                Append("validationKey matches WriteAuthorizationApiKeys", DebugMode.Verbose, DebugIndent.None)
            Else
                Return New BooleanResult(False) With {.FailMessage = ("Invalid validation key")}
            End If
            Try
                ' The shutdown runs through DispatchService with exit code Ok, and True is
                ' returned after the dispatched call completes.
                Await DispatchService.InvokeAsyncFn(Async Sub()
                                                        Await My.Application.ShutdownApplicationAsync(Application.ExitCodesEnum.Ok, True)
                                                    End Sub)
                Return New BooleanResult(True)
            Catch ex As Exception
                ' The error is reported twice. The second call's returned text becomes the body of
                ' the 500 response, which reaches the client as an HttpResponseException.
                ReportError("failed to request application shutdown", ex, True, True)
                Dim temp = ReportError(My.Resources.GeneralResources.RequestingResToShutdownText, ex, True)
                Dim resp As New HttpResponseMessage(Net.HttpStatusCode.InternalServerError)
                resp.Content = New Net.Http.StringContent(temp)
                Throw New Web.Http.HttpResponseException(resp)
            End Try
        End Function

#End Region

#Region "Settings & limits"

        <HttpGet, Authorize, AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
        Public Async Function GetAnywhereSiteName() As Task(Of StringResult)
            Try
                ' Reads the station with index 0, the one the error message calls the first
                ' station.
                Dim station = Await RemoteEditEngine.Current.InternalMyriadDatabase.ReadStationInfoAsync(0, True)
                ' In VB a Nothing string compares equal to "", so a missing station or key both
                ' take the Else branch.
                If station?.BRApiKey > "" Then
                    Dim anywhereinfo = Await GarnoBex.ReadStationAnywhereInformationAsync(station.BRApiKey)
                    ' Any failure or exception text from the Anywhere lookup is passed back by
                    ' building the result from the whole response.
                    If anywhereinfo?.FailOrExceptionMessage > "" Then Return New StringResult(anywhereinfo)
                    Return New StringResult(anywhereinfo?.Result?.AnywhereCloudSiteName)
                Else
                    Return New StringResult(Nothing, My.Resources.RemoteResources.FirstStationDoesNotHaveBRAPIKeyConfiguredErrorText)
                End If
            Catch ex As Exception
                Return New StringResult(Nothing, ex)
            End Try
        End Function

#End Region

#Region "Azure signalR"

        ''' <summary>
        ''' Requires write permission on the API key and is hidden from API explorer. It posts a
        ''' settings-changed message instead of reloading anything locally.
        ''' </summary>
        <HttpPost, Authorize, AuthorizeByApiKey(NeedsWritePermission:=True, AllowAccessViaUserToken:=True), ApiExplorerSettings(IgnoreApi:=True)>
        Public Async Function ReloadAzureSettings(Optional reference As String = Nothing) As Task(Of BooleanResult)
            Dim cp As System.Security.Claims.ClaimsIdentity = TryCast(Me.User.Identity, System.Security.Claims.ClaimsIdentity)

            'Obtain user details from claims object
            If cp IsNot Nothing Then
                Dim validatedUser = AuthorizedOpenApiConnections.GetValidatedUserInfo(cp)?.User?.GetAsMyriadUser()
                If validatedUser Is Nothing Then Return New BooleanResult With {.FailMessage = My.Resources.GeneralResources.UserNotAuthenticatedText}
                ' A claims user passes if it is a system account or may edit either database or
                ' application settings; lacking all three, it gets a fail message.
                If Not validatedUser.IsSystemAccount AndAlso Not validatedUser.MyriadPermissions.General.CanEditDatabaseSettings AndAlso Not validatedUser.MyriadPermissions.General.CanEditApplicationSettings Then Return New BooleanResult With {.FailMessage = My.Resources.TaskResources.UserDoesNotHavePermissionToChangeSettingsSoCannotRequestAnAppToShutdownText}
            End If
            ' The call is logged before sending, whatever the outcome, with the reference embedded
            ' in the log text.
            RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Api, String.Format("OpenAPI:ReloadAzureSettings({0})", reference), "")
            Try
                ' The message goes to the Settings topic with type All and the caller's reference,
                ' and the returned Boolean reflects whether the send succeeded.
                Dim topic As New ServiceMessaging.TopicStructure(ServiceMessaging.TopicStructure.TopicEnum.Settings)
                Dim settingsmsg As New MyriadDatabaseCore6.Messaging.SettingsChangedMessage With
                        {.SettingsType = MyriadDatabaseCore6.Messaging.SettingsChangedMessage.SettingsTypeEnum.All,
                        .SettingsReferenceString = reference}
                Dim success = Await RemoteEditEngine.Current.AzureMessagingProvider.SendTopicMessageAsync(topic, settingsmsg)
                Return New BooleanResult(success)
            Catch ex As Exception
                ' Send failures are reported and turned into an HTTP 500 response carrying the
                ' reported text.
                Dim temp = ReportError("sending the request to reload the Azure Settings", ex, True, False)
                Dim resp As New HttpResponseMessage(Net.HttpStatusCode.InternalServerError)
                resp.Content = New Net.Http.StringContent(temp)
                Throw New HttpResponseException(resp)
            End Try
        End Function

#End Region

    End Class


End Namespace
