' Exposes application-level Web API endpoints: read-only status, version and profile-name queries,
' plus a hidden shutdown command. GetStatus copies each importer group of the running
' AutoImportEngine into a status snapshot. The read endpoints rely on API-key read permission.
' RequestShutdown carries no authorization attributes and checks the supplied key itself before
' passing shutdown to the dispatcher.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadAutoImporter6d.My.Resources
Imports GaldeLio.MyriadCore6.CoreClasses
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6.ImporterGroups
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http

Namespace Connections.Api

    ''' <summary>
    ''' Application-level commands. Used by SharedSettings
    ''' </summary>
    Public Class ApplicationController
        Inherits ApiController
        ''' <summary>
        ''' Returns the application status
        ''' </summary>
        ''' <returns>Returns OK even if system is reporting errors</returns>
        <HttpGet, Authorize, AuthorizeByApiKey(NeedsWritePermission:=False)>
        Public Function GetStatus() As AutoImporterApplicationStatus
            ' Declared outside the Try so the Catch can replace it with an error-carrying status.
            Dim ret As AutoImporterApplicationStatus

            Try
                ret = New AutoImporterApplicationStatus()
                ret.InitialiseProperties()

                ' get process start time
                Dim proc As Process = Process.GetCurrentProcess
                ' Process start time is local, so it is converted to UTC to match the other UTC
                ' fields in the snapshot.
                ret.ApplicationStartTimeUtc = proc.StartTime.ToUniversalTime()

                '--- gather status of each group
                For Each g As ImporterGroup In AutoImporter.AutoImportEngine.Current.Groups.ToList
                    Dim gs As AutoImporterApplicationStatus.AutoImporterGroupStatus = New AutoImporterApplicationStatus.AutoImporterGroupStatus
                    gs.GroupName = g.GroupName
                    gs.Reference = g.Reference
                    ' Disabled groups report Unknown status and an empty next-check time, whatever
                    ' the group object itself holds.
                    gs.Status = If(g.IsEnabled, g.Status, ImporterGroup.StatusEnum.Unknown)
                    gs.TimeToNextCheck = If(g.IsEnabled, g.TimeToNextCheck, "")
                    gs.LastImportedMediaId = g.LastSuccessfulImportMediaId
                    gs.LastCheckedDateUtc = g.LastCheckedDateUtc
                    gs.LastImportDateUtc = If(g.HasLastSuccessfulImportDate, g.LastSuccessfulImportDateUtc, "")
                    gs.IsEnabled = g.IsEnabled
                    gs.Progress = g.Progress
                    gs.CheckingInProgress = g.CheckingInProgress

                    ret.Groups.Add(gs)
                Next
            Catch ex As Exception
                ' On any exception the partially filled snapshot is discarded, so the caller gets
                ' a status object carrying the error text and exception instead of an HTTP error.
                ret = New AutoImporterApplicationStatus(GeneralResources.CouldNotReadApplicationStatusText, ex)
            End Try

            Return ret
        End Function

        ''' <summary>
        ''' Returns version details for application
        ''' </summary>
        ''' <returns>Returns version or null on exception</returns>
        <HttpGet, Authorize, AuthorizeByApiKey(NeedsWritePermission:=False)>
        Public Function GetVersion() As ObjectResult(Of ApplicationVersion)
            Try
                ' Version strings come from the file metadata of the resource assembly, while
                ' AssemblyVersion comes from My.Application.Info.
                Dim info As FileVersionInfo = FileVersionInfo.GetVersionInfo(Application.ResourceAssembly.Location)
                Return New ObjectResult(Of ApplicationVersion)(New ApplicationVersion() With {
                    .AssemblyVersion = My.Application.Info.Version,
                    .InformationVersion = info.ProductVersion,
                    .FileVersion = info.FileVersion
                })
            Catch ex As Exception
                ___BRDebug.ReportError("failed to return version", ex, True)
                ' The error is reported and Nothing is returned instead of an HTTP error.
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns the application profile name (if supported)
        ''' </summary>
        ''' <returns>Returns profile name if supported; else blank string</returns>
        <HttpGet, Authorize, AuthorizeByApiKey(NeedsWritePermission:=False)>
        Public Function GetProfileName() As StringResult
            ' The null-conditional chain passes Nothing to StringResult when either Application or
            ' SharedSettings is Nothing.
            Return New StringResult(My.Application?.SharedSettings?.ProfileName)
        End Function

        ''' <summary>
        ''' Shuts down the application
        ''' </summary>
        ''' <returns>Returns true on success</returns>
        <HttpGet, HttpPost, System.Web.Http.Description.ApiExplorerSettings(IgnoreApi:=True)>
        Public Async Function RequestShutdown(ByVal validationKey As String) As Task(Of BooleanResult)
            ' Either the launch validation key or any write-permission API key is accepted. The
            ' branches differ only in the debug message they log.
            If String.Equals(My.Application.LaunchValidationKey, validationKey) Then
                ___BRDebug.Append("validationKey matches LaunchValidationKey", DebugMode.Info, DebugIndent.None)
            ElseIf AuthorizeByApiKeyAttribute.WriteAuthorizationApiKeys.Contains(validationKey) Then
                ___BRDebug.Append("validationKey matches WriteAuthorizationApiKeys", DebugMode.Info, DebugIndent.None)
            Else
                ' A wrong key gives a False result with a message, not an HTTP error status.
                Dim unauthorisedRet As BooleanResult = New BooleanResult(False) With {
                    .FailMessage = "Invalid validation key"
                }
                Return unauthorisedRet
            End If

            Try
                ' Shutdown runs through DispatchService with exit code Ok. True is returned once
                ' that invocation returns.
                Await DispatchService.InvokeAsyncFn(Async Sub() Await My.Application.ShutdownApplicationAsync(Application.ExitCodesEnum.Ok, True))
                Return New BooleanResult(True)
            Catch ex As Exception
                ___BRDebug.ReportError("failed to request application shutdown", ex, True, True)
                ' The second report produces the message text, which becomes the body of the HTTP
                ' 500 response thrown below.
                Dim message As String = ___BRDebug.ReportError(GeneralResources.RequestingResToShutdownText, ex, True)
                Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.InternalServerError) With {
                        .Content = New StringContent(message)
                    })
            End Try
        End Function

    End Class

End Namespace
