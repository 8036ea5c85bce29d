Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.CoreClasses
Imports GaldeLio.MyriadDatabaseCore6.Connections

Namespace Connections.Api

    ''' <summary>
    ''' Application-level calls of the playout engine: its status and version (polled by the status
    ''' monitor), its profile, and the shutdown request the management service makes.
    ''' </summary>
    Public Class ApplicationController
        Inherits ApiController

        ''' <summary>
        ''' Returns the status of the engine and of each open station
        ''' </summary>
        ''' <returns>Returns OK even if system is reporting errors</returns>
        <HttpGet, Authorize, AuthorizeByApiKey(NeedsWritePermission:=False)>
        Public Function GetStatus() As MyriadPlayoutApplicationStatus
            ' Any exception while the status is being built returns a status made from an error
            ' text and the exception, so the caller still gets a normal response.
            Try
                Dim status As New MyriadPlayoutApplicationStatus()
                status.InitialiseProperties()
                ' With no media engine, the player type falls back to NotSet instead of throwing.
                status.MediaEngineType = If(My.Application.MediaEngine?.PlayersType, MyriadMediaEngineCore6.MediaEngine.PlayerTypeEnum.NotSet)

                ' ToList copies the active stations into a list first, and the loop then works
                ' over that copy.
                For Each station In My.Application.ActiveStations.Values.ToList
                    ' Each missing piece has its own fallback: the name stays Nothing, the id
                    ' becomes 0, the on-air status becomes Error and the QAE mode becomes Unknown.
                    ' A station that is only partly set up is still listed.
                    status.Stations.Add(New MyriadPlayoutApplicationStatus.StationStatus With {
                        .StationName = station.StationInfo?.StationName,
                        .StationId = If(station.StationInfo?.StationId, 0),
                        .OnAirStatus = If(station.OnAir?.Status, MyriadDatabaseCore6.OnAirControl.StatusEnum.Error),
                        .QaeCurrentMode = If(station.Qae?.QaeState?.Mode, MyriadDatabaseCore6.DbCoreShared.QaeModeEnum.Unknown)
                    })
                Next

                Return status
            Catch ex As Exception
                Return New MyriadPlayoutApplicationStatus(GeneralResources.CouldNotReadApplicationStatusText, ex)
            End Try
        End Function

        ''' <summary>
        ''' Returns version details for application
        ''' </summary>
        ''' <returns>Returns version or null on exception</returns>
        <HttpGet, Authorize, AuthorizeByApiKey(NeedsWritePermission:=False)>
        Public Function GetVersion() As ObjectResult(Of ApplicationVersion)
            Try
                ' Reads the version resource of the file that holds this controller's assembly.
                ' AssemblyVersion comes from the assembly name, and the product and file versions
                ' come from that resource.
                Dim info As FileVersionInfo = FileVersionInfo.GetVersionInfo(GetType(ApplicationController).Assembly.Location)
                Return New ObjectResult(Of ApplicationVersion)(New ApplicationVersion() With {
                    .AssemblyVersion = GetType(ApplicationController).Assembly.GetName.Version,
                    .InformationVersion = info.ProductVersion,
                    .FileVersion = info.FileVersion
                })
            Catch ex As Exception
                ___BRDebug.ReportError("failed to return version", ex, True)
                ' After the error is reported, the caller receives Nothing instead of an error
                ' result.
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns the name of the Profile being used to launch this application
        ''' </summary>
        <HttpGet, Authorize, AuthorizeByApiKey(NeedsWritePermission:=False)>
        Public Function GetProfileName() As StringResult
            ' The null-conditional chain means the StringResult wraps Nothing when there is no
            ' application or no shared settings.
            Return New StringResult(My.Application?.SharedSettings?.ProfileName)
        End Function

        ''' <summary>
        ''' Shuts down the application
        ''' </summary>
        ''' <returns>Returns true on success</returns>
        <HttpGet, HttpPost, System.Web.Http.Description.ApiExplorerSettings(IgnoreApi:=True)>
        Public Async Function RequestShutdown(validationKey As String) As Task(Of BooleanResult)
            ' This action has no Authorize attributes, so this key check decides access. The key
            ' must equal the launch key exactly, by case-sensitive ordinal comparison, or be one
            ' of the write API keys.
            If String.Equals(My.Application.LaunchValidationKey, validationKey) Then
                ___BRDebug.Append("validationKey matches LaunchValidationKey", DebugMode.Info, DebugIndent.None)
            ElseIf AuthorizeByApiKeyAttribute.WriteAuthorizationApiKeys.Contains(validationKey) Then
                ___BRDebug.Append("validationKey matches WriteAuthorizationApiKeys", DebugMode.Info, DebugIndent.None)
            Else
                Return New BooleanResult(False) With {.FailMessage = "Invalid validation key"}
            End If

            Try
                ' The shutdown runs on the dispatcher inside an Async Sub. Its own await is not
                ' passed back here, so True can be returned before the shutdown finishes.
                Await DispatchService.InvokeAsyncFn(Async Sub() Await My.Application.ShutdownApplicationAsync(Application.ExitCodesEnum.Normal, True))
                Return New BooleanResult(True)
            Catch ex As Exception
                ___BRDebug.ReportError("failed to request application shutdown", ex, True, True)
                ' The second ReportError call returns the message text that becomes the response
                ' body.
                Dim message As String = ___BRDebug.ReportError(GeneralResources.RequestingResToShutdownText, ex, True)
                ' Throwing HttpResponseException makes Web API answer with status 500 and that
                ' text, instead of returning a BooleanResult.
                Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.InternalServerError) With {
                        .Content = New StringContent(message)
                    })
            End Try
        End Function

    End Class

End Namespace
