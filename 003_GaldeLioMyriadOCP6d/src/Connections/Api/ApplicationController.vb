Imports System.Net.Http
Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports System.Web.Http
Imports GaldeLio.MyriadOCP6d.My.Resources
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadCore6.CoreClasses
Imports GaldeLio.MyriadOCP6d.OCP

Namespace Connections.Api


''' <summary>
''' Allows direct control or status-reading of this Windows application. The application can be downloaded from
''' the vendor's website, and this may be done programmatically.
''' </summary>
''' <remarks>A Windows Service that communicates with the adjacent Windows Application on the same computer
''' so that the app may be remotely monitored and (re-)launched automatically.</remarks>
Partial Public Class ApplicationController
    Inherits ApiController

    <HttpGet>
    <Authorize()>
    <AuthorizeByApiKey(NeedsWritePermission:=False)>
    Public Function GetStatus() As ApplicationStatus
        Try

            Dim asr As New ApplicationStatus()
            asr.InitialiseProperties()

            ' ToList iterates a copy, so the station collection can change during the loop. If the
            ' application or engine is Nothing, the ?. chain yields Nothing and For Each throws.
            ' The catch then returns a failure status rather than an empty list.
            For Each station In My.Application?.OcpEngine?.OCPStations.ToList()
                Dim ocpStationStatus As New Api.ApplicationController.ApplicationStatus.OCPStationStatus With
                {
                    .StationName = station.StationInfo.StationName,
                    .StationId = station.StationId,
                    .Reference = station.Settings.StationReference,
                    .Controller = station.Controller,
                    .ControllerConnectionId = station.ControllerConnectionId,
                    .StationStatus = station.Status,
                    .AggregateStatus = station.AggregateStatus
                }

                asr.Stations.Add(ocpStationStatus)
            Next


            Return asr

        Catch ex As Exception
            ' Errors become a status object carrying the message, not an HTTP error.
            Return New ApplicationStatus(GeneralResources.CouldNotReadApplicationStatusText, ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the application version. Note that this may be called before launching,
    ''' so has no database-access etc.
    ''' </summary>
    ''' <returns></returns>
    <HttpGet>
    <Authorize()>
    <AuthorizeByApiKey(NeedsWritePermission:=False)>
    Public Function GetVersion() As ObjectResult(Of ApplicationVersion)
        Try
            Dim asm = FileVersionInfo.GetVersionInfo(System.Windows.Application.ResourceAssembly.Location)

            ' These are three separate versions: the assembly version, the product (informational)
            ' version and the file version of the running executable.
            Dim result As New ApplicationVersion With
            {
                .AssemblyVersion = My.Application.Info.Version,
                .InformationVersion = asm.ProductVersion,
                .FileVersion = asm.FileVersion
            }

            Return New ObjectResult(Of ApplicationVersion)(result)
        Catch ex As Exception
            ___BRDebug.ReportError("failed to return version", ex, True)
            ' On failure the caller receives an empty body rather than an error code.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the name of the Profile being used to launch this application
    ''' </summary>
    <HttpGet>
    <Authorize()>
    <AuthorizeByApiKey(NeedsWritePermission:=False)>
    Public Function GetProfileName() As StringResult
        ' The null-conditionals let this answer before settings exist, in which case the result
        ' wraps Nothing.
        Return New StringResult(My.Application?.SharedSettings?.ProfileName)
    End Function

    ''' <summary>
    ''' Simulates the user clicking on the close 'x'
    ''' </summary>
    ''' <returns></returns>
    <HttpPost>
    <HttpGet>
    <System.Web.Http.Description.ApiExplorerSettings(IgnoreApi:=True)>
    Public Async Function RequestShutdown(validationKey As String) As Task(Of BooleanResult)

        ' Either the launch validation key or a write API key is accepted. Anything else is
        ' refused before any shutdown work starts.
        If String.Equals(My.Application.LaunchValidationKey, validationKey) Then
            Append("validationKey matches LaunchValidationKey", DebugMode.Debug, DebugIndent.None)
        ElseIf AuthorizeByApiKeyAttribute.WriteAuthorizationApiKeys.Contains(validationKey) Then
            Append("validationKey matches WriteAuthorizationApiKeys", DebugMode.Debug, DebugIndent.None)
        Else
            Return New BooleanResult(False) With {.FailMessage = "Invalid validation key"}
        End If

        Try
            ' An Async Sub lambda returns at its first incomplete await, so this await cannot see
            ' the shutdown finish or fail after that point. True only means the shutdown was
            ' requested.
            Await DispatchService.InvokeAsyncFn(Async Sub()
                                                    Await My.Application.ShutdownApplicationAsync(Application.ExitCodesEnum.Ok, True)
                                                End Sub)


            Return New BooleanResult(True)

        Catch ex As Exception
            ReportError("failed to request application shutdown", ex, True, True)
            Dim msg As String = ReportError(GeneralResources.RequestingResToShutdownText, ex, True)

            ' A failure to request shutdown surfaces as HTTP 500 with the reported message as the
            ' body, not as a False result.
            Throw New HttpResponseException(New HttpResponseMessage(Net.HttpStatusCode.InternalServerError) With
                                            {.Content = New StringContent(msg)})


        End Try
    End Function


End Class

End Namespace
