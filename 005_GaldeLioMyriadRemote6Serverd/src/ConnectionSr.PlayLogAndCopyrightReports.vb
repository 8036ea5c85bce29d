Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Connections.SharedFn
Imports GaldeLio.MyriadCore6.PlayHistory
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.OCP.Storage
Imports GaldeLio.MyriadDatabaseCore6.PlayHistory
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.PlayHistory
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

#Region "OCP"

    ''' <summary>
    ''' Resolves the OCP API base URL for a station in three steps: read its OCP location id, load
    ''' that location's record, then build the endpoint from the location's suggested network
    ''' address.
    ''' </summary>
    Private Shared Async Function ReadOCPOpenAPIValues(stationId As Integer) As Task(Of ObjectResult(Of ReadValues))
        Dim myriadDatabase As MyriadDatabase = RemoteEditEngine.Current.InternalMyriadDatabase
        If myriadDatabase Is Nothing Then Return New ObjectResult(Of ReadValues) With {.FailMessage = My.Resources.PlayoutStringResources.DatabaseConnectionCouldNotBeFoundText}
        Try
            Dim ocpStatus = Await RemoteEditEngine.Current.InternalMyriadDatabase.OcpStorage.ReadOCPLocationAsync(stationId)
            ' Passing the storage result straight through keeps its fail message when the read
            ' returned no location.
            If ocpStatus Is Nothing OrElse ocpStatus.Result Is Nothing Then Return New ObjectResult(Of ReadValues)(ocpStatus)
            ' A location id of zero or below means the station is not linked to any OCP instance.
            If ocpStatus.Result.OCPLocationId <= 0 Then Return New ObjectResult(Of ReadValues) With {.FailMessage = My.Resources.PlayoutStringResources.StationNotRegisteredWithAnyMyriadOCPInstancesText}
            Dim locInfo = Await myriadDatabase.ReadLocationInfoAsync(ocpStatus.Result.OCPLocationId, True)
            If locInfo Is Nothing Then Return New ObjectResult(Of ReadValues) With {.FailMessage = My.Resources.PlayoutStringResources.OCPLocationForThisStationCouldNotBeFoundInTheDatabaseText}

            Dim baseUrl As String = Nothing

            ' Only an OCP server location yields a URL; any other software type leaves baseUrl as
            ' Nothing.
            Select Case locInfo.SoftwareType
                Case LocationInfo.SoftwareTypeEnum.MyriadOCPServer
                    baseUrl = GetOCPOpenApiEndpoint(uri:=locInfo.GetSuggestedNetworkConnectionAddress())
            End Select


            ' This is returned as a success even when baseUrl is still Nothing, so callers must
            ' check the URL itself.
            Return New ObjectResult(Of ReadValues)(New ReadValues With {.baseUrl = baseUrl})
        Catch ex As Exception
            Dim msg As String = ___BRDebug.ReportError("finding the location of the OCP instance for this station", ex)
            Return New ObjectResult(Of ReadValues)(msg, ex)
        End Try
    End Function

#End Region

#Region "Playhistory"


    ''' <summary>
    ''' Returns the play log items for the requested date range, read from the database of the
    ''' caller's own connection.
    ''' </summary>
    Public Async Function ReadPlayLogDisplayItems(params As IPlayLog.ReadDisplayItemsParams) As Task(Of ObjectResult(Of List(Of PlayLogItemViewModel))) Implements IPlayHistorySr.ReadPlayLogDisplayItems
        ___BRDebug.EnterMethod2()
        If params Is Nothing Then
            ___BRDebug.ExitMethod2(, "No params")
            Return New ObjectResult(Of List(Of PlayLogItemViewModel)) With {.FailMessage = My.Resources.DatabaseResources.NoParamsSuppliedText}
        End If
        Try
            ' Any failure here or below, including a missing connection, ends in the Catch and is
            ' reported with the could-not-find-connection text.
            Dim _rc = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            With _rc
                .UpdateMessageReceivedDate()
                ' Reading play logs needs media editing rights; the refusal is logged against the
                ' connection before the failure is returned.
                If Not .CanRemoteEditMedia Then
                    _rc.AddToLog(My.Resources.PlayoutStringResources.RejectedReadPlayLogItemsRequestMediaEditingNotEnabledForStationText, AppLogItemStruct.SourceTypeEnum.RemoteConnection)
                    Return New ObjectResult(Of List(Of PlayLogItemViewModel)) With {.FailMessage = My.Resources.DatabaseResources.RemoteEditingFeaturesAreNotEnabledForThisStationText}
                End If
                ' The UTC range is shown as local long dates only in this log text; the params go
                ' to the database unchanged.
                _rc.AddToLog(String.Format(My.Resources.PlayoutStringResources.ReadingPlayLogsForValueToValueText, params.StartDateTimeUtc.ToLocalTime.ToLongDateString, params.EndDateTimeUtc.ToLocalTime.ToLongDateString), AppLogItemStruct.SourceTypeEnum.RemoteConnection)
                ' The params object is passed through as received, and the second argument is
                ' given as Nothing.
                Dim listFromThread = Await .MyriadDatabase.PlayLog.ReadDisplayItemsAsync(params:=params, Nothing)
                Return New ObjectResult(Of List(Of PlayLogItemViewModel))(Value:=listFromThread)
            End With
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of List(Of PlayLogItemViewModel))(ex)
        Finally
            ___BRDebug.ExitMethod2()
        End Try
    End Function

    Public Async Function ReadAvailableCopyrightReportFormats() As Task(Of ObjectResult(Of List(Of CopyrightReportFormat))) Implements IPlayHistorySr.ReadAvailableCopyrightReportFormats
        ___BRDebug.EnterMethod2()
        Try
            Dim _rc = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            With _rc
                .UpdateMessageReceivedDate()
                If Not .CanRemoteEditMedia Then
                    _rc.AddToLog(My.Resources.PlayoutStringResources.RejectedReadCopyrightFormatsRequestMediaEditingNotEnabledForStationText, AppLogItemStruct.SourceTypeEnum.RemoteConnection)
                    Return New ObjectResult(Of List(Of CopyrightReportFormat)) With {.FailMessage = My.Resources.DatabaseResources.RemoteEditingFeaturesAreNotEnabledForThisStationText}
                End If
                ' The formats are read without awaiting, and a Nothing result becomes a fail
                ' message instead of an empty list.
                Dim sr As List(Of CopyrightReportFormat) = PlayHistoryShared.ReadAvailableCopyrightReportFormats(.MyriadDatabase)
                If sr Is Nothing Then
                    Await Task.CompletedTask
                    Return New ObjectResult(Of List(Of CopyrightReportFormat)) With {.FailMessage = My.Resources.PlayoutStringResources.FailedToCreateCopyrightReportFromPlayLogsText}
                End If
                Return New ObjectResult(Of List(Of CopyrightReportFormat))(sr)
            End With
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of List(Of CopyrightReportFormat))(ex)
        Finally
            ___BRDebug.ExitMethod2()
        End Try
    End Function

    ''' <summary>
    ''' Wraps the older two-argument call in the params form, with ReturnPlayLogItems set to False
    ''' so only report rows are asked for.
    ''' </summary>
    Public Async Function ReadCopyrightReport(params As IPlayLog.ReadDisplayItemsParams, reportFormat As CopyrightReportFormat) As Task(Of ObjectResult(Of List(Of CopyrightReportResultItem))) Implements IPlayHistorySr.ReadCopyrightReport
        Return Await ReadCopyrightReportWithParams(params:=New IPlayHistorySr.ReadCopyrightReportParams With {.PlayLogParams = params, .ReportFormat = reportFormat, .ReturnPlayLogItems = False})
    End Function

#End Region

End Class
