' Serves remote clients' requests about station export settings and export-format entitlements.
' Both methods find the caller's remote connection from the SignalR connection id, record that a
' message arrived, check login and that the station exists, then pass the work to the database
' layer and return its result object. Reading exports also requires remote administration,
' permission to edit database settings and SchedulePlus on the station's enabler code, and it
' blanks stored FTP and Dropbox credentials unless the caller asks for them. Exceptions are caught
' and returned as failed results instead of propagating to the client.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.RemoteServiceConfig
Imports GaldeLio.MyriadDatabaseCore6.StationExports
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports GaldeLio.MyriadRemote6.Core

Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of GaldeLio.MyriadRemote6.Core.ICallbackSr)
    Implements GaldeLio.MyriadRemote6.Core.IVoiceTracksSr, GaldeLio.MyriadPlayoutCore6.ICredentialsSr, GaldeLio.MyriadRemote6.Core.IDatabaseSr, GaldeLio.MyriadRemote6.Core.IFavouritesSr, GaldeLio.MyriadRemote6.Core.News.INewsSr, GaldeLio.MyriadNewsDatabaseCore6.INewsSr6, GaldeLio.MyriadRemote6.Core.IOcpSr, GaldeLio.MyriadRemote6.Core.IPlayHistorySr, GaldeLio.MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager, GaldeLio.MyriadRemote6.Core.IReportsSr, GaldeLio.MyriadRemote6.Core.IAnalysisSr, GaldeLio.MyriadRemote6.Core.ISessionSr, GaldeLio.MyriadPlayoutCore6.IStationSr, GaldeLio.MyriadRemote6.Core.MyriadTasks.ITasksSr, GaldeLio.MyriadRemote6.Core.IConnectionSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.IDirectorySr, GaldeLio.MyriadRemote6.Core.IImporterGroupsSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.ILogSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.IMediaSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.IScheduleSr, GaldeLio.MyriadRemote6.Core.ISecuritySr


    ''' <summary>
    ''' The nullable isEnabled is passed unchanged to the database read, and includeCredentials only
    ''' decides whether credential fields survive in the returned list.
    ''' </summary>
    Public Async Function ReadStationExportsSettings(stationId As Integer, isEnabled As Boolean?, includeCredentials As Boolean) As Task(Of ObjectResult(Of List(Of IStationExportSettings))) Implements ISessionSr.ReadStationExportsSettings
        Try
            ___BRDebug.EnterMethod2()

            ' If no connection matches the id, remc is Nothing, so the first member access inside
            ' the With throws and the Catch block reports it as a failed result.
            Dim remc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With remc
                .UpdateMessageReceivedDate()

                ' Checks run in a fixed order: remote administration, then login, then permission.
                ' Only the remote-administration rejection is written to the connection log; the
                ' permission failure goes to the debug trace only.
                If Not .CanRemoteAdminister Then
                    remc.AddToLog(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RejectedReadStationExportsRemoteAdministrationNotEnabledText, AppLogItemStruct.SourceTypeEnum.Connection, LoggingLevelEnum.Normal)
                    Return New ObjectResult(Of List(Of IStationExportSettings))(Nothing, MyriadDatabaseCore6.My.Resources.RemoteResources.RemoteAdminFeaturesNotEnabledErrorText)
                End If

                ' The null-conditional chain treats a missing user, permissions object or General
                ' section as not logged in. This result sets only FailMessage and leaves Result at
                ' its default.
                If .MyriadUser?.MyriadPermissions?.General Is Nothing Then Return New ObjectResult(Of List(Of IStationExportSettings))() With {.FailMessage = Localisation.My.Resources.GeneralResources.NotLoggedInText}
                If Not .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
                    ___BRDebug.Append("Doesn't have CanEditDatabaseSettings permissions")
                    Return New ObjectResult(Of List(Of IStationExportSettings))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText)
                End If

                Dim station = Await remc.MyriadDatabase.ReadStationInfoAsync(stationId, True)
                If station Is Nothing Then
                    ___BRDebug.Append($"Station {stationId} does not exist")
                    Return New ObjectResult(Of List(Of IStationExportSettings))(Nothing, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationValueDoesNotExistInThisDatabaseText, stationId))

                End If
                ' A missing enabler-code record is rejected exactly like one whose SchedulePlus
                ' flag is off, and both cases are logged.
                Dim enablerCodeSettings = Await .MyriadDatabase.ReadStationEnablerCodeAsync(stationId, True, False, True)
                If enablerCodeSettings Is Nothing OrElse Not enablerCodeSettings.SchedulePlus Then
                    remc.AddToLog(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RejectedReadStationExportsStationNotEnabledForMyriadScheduleProText, AppLogItemStruct.SourceTypeEnum.Connection, LoggingLevelEnum.Normal)
                    Return New ObjectResult(Of List(Of IStationExportSettings))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationNotEnabledForScheduleProText)
                End If
                ' Exports are read for the station's FamilySettingsStationId rather than the
                ' requested stationId, so the list comes from whichever station that property
                ' names.
                Dim result = Await .MyriadDatabase.ReadStationExportsAsync(station.FamilySettingsStationId, isEnabled)
                ' Credentials are cleared in place on the returned objects. For example,
                ' includeCredentials False always blanks them, while True keeps them only when
                ' CanEditDatabaseSettings is set, which the earlier check already required.
                If result?.Result IsNot Nothing AndAlso (Not includeCredentials OrElse Not .MyriadUser?.MyriadPermissions?.General?.CanEditDatabaseSettings) Then
                    For Each exportSetting In result.Result
                        If exportSetting.LogFilesLocation IsNot Nothing Then
                            exportSetting.LogFilesLocation.FtpUsername = String.Empty
                            exportSetting.LogFilesLocation.FtpPassword = String.Empty
                            exportSetting.LogFilesLocation.DropboxToken = String.Empty
                            exportSetting.LogFilesLocation.DropboxRefreshToken = String.Empty
                        End If
                    Next
                End If

                ' The result is traced only when debug mode is on; it is returned either way.
                ___BRDebug.Append2(___BRDebug.DebugMode, $"Result {result?.ToString}")
                Return result
            End With
        Catch ex As Exception
            ' The ReportError output and the exception are both handed to the failed result, so
            ' the client receives an error result rather than a hub fault.
            Return New ObjectResult(Of List(Of IStationExportSettings))(___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, True), ex)
        Finally
            ___BRDebug.ExitMethod2()
        End Try
    End Function

    ''' <summary>
    ''' Lighter than the exports read: it needs only a logged-in user and an existing station, with
    ''' no remote-administration or permission check.
    ''' </summary>
    Public Async Function CheckStationExportFormatsEntitlements(stationId As Integer) As Task(Of BooleanResult) Implements ISessionSr.CheckStationExportFormatsEntitlements
        Try
            ___BRDebug.EnterMethod2()

            Dim remc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remc.UpdateMessageReceivedDate()
            If remc.MyriadUser?.MyriadPermissions?.General Is Nothing Then Return New BooleanResult() With {.FailMessage = Localisation.My.Resources.GeneralResources.NotLoggedInText}

            Dim station = Await remc.MyriadDatabase.ReadStationInfoAsync(stationId, True)
            If station Is Nothing Then
                ___BRDebug.Append($"Station {stationId} does not exist")
                Return New BooleanResult(False, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationValueDoesNotExistInThisDatabaseText, stationId))
            End If

            ' The original stationId is passed here, whereas the exports read uses the station's
            ' FamilySettingsStationId.
            Dim result = Await remc.MyriadDatabase.CheckStationExportFormatsEntitlementsAsync(stationId)
            ___BRDebug.Append2(___BRDebug.DebugMode, $"Result {result?.ToString}")
            Return result
        Catch ex As Exception
            ' Failures, including a missing connection, come back as a BooleanResult built from
            ' the ReportError output and the exception.
            Return New BooleanResult(___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, True), ex)
        Finally
            ___BRDebug.ExitMethod2()
        End Try

    End Function
End Class
