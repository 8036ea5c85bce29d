Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Reports
Imports GaldeLio.MyriadDatabaseCore6.Reports.Users
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core.Interfaces


Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IVoiceTracksSr, ICredentialsSr, IDatabaseSr, IFavouritesSr, News.INewsSr, MyriadNewsDatabaseCore6.INewsSr6, ISessionSr, IStationSr, MyriadTasks.ITasksSr, IConnectionSr, IDirectorySr, IPlayHistorySr, IImporterGroupsSr, ILogSr, IOcpSr, IReportsSr, IMediaSr
    Implements IScheduleSr, IAnalysisSr, MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager, ISecuritySr

#Region "Read User Summary Report"

    ''' <summary>
    ''' Two SignalR hub calls for remote directory administration: one builds the user summary
    ''' report and the other clears a contact's one-time-password key. Both look up the caller's
    ''' RemoteConnection by the hub connection id and refresh its last-message time. They then run
    ''' the same four guards in the same order: a station is selected, the station allows remote
    ''' directory management, the user is logged in with directory permissions, and the user can
    ''' edit users anywhere. The first guard that fails returns its own message. Failures come back
    ''' inside the result object rather than being thrown, with an inner catch for the database work
    ''' and an outer catch for everything else.
    ''' </summary>
    Public Async Function ReadUserSummaryReport() As Task(Of ObjectResult(Of List(Of ReportItem))) Implements IReportsSr.ReadUserSummaryReport
        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With connection
                .UpdateMessageReceivedDate()

                ' A negative StationId means no station is selected. Each guard returns
                ' immediately, so later guards can assume the earlier ones passed.
                If .StationId < 0 Then
                    DebugMode.Append(DatabaseResources.NoStationSelectedText)
                    Return New ObjectResult(Of List(Of ReportItem))(Nothing, DatabaseResources.NoStationSelectedText)
                End If
                If Not .CanRemoteManageDirectory Then
                    DebugMode.Append("Does not have Manage Directory feature")
                    Return New ObjectResult(Of List(Of ReportItem))(Nothing, RESStringResources.StationNotEnabledForRemoteDirectoryManagementText)
                End If
                ' The null-conditional makes a missing MyriadUser count as not logged in. This
                ' matters because the next guard dereferences MyriadUser without a null check.
                If .DirectoryDatabase Is Nothing OrElse .MyriadUser?.DirectoryPermissions Is Nothing Then
                    DebugMode.Append("Not logged in")
                    Return New ObjectResult(Of List(Of ReportItem))(Nothing, Localisation.My.Resources.GeneralResources.NotLoggedInText)
                End If
                If Not .MyriadUser.DirectoryPermissions.CanEditUsersAnywhere Then
                    DebugMode.Append("Doesn't have CanEditUsersAnywhere permissions")
                    Return New ObjectResult(Of List(Of ReportItem))(Nothing, PlayoutStringResources.DontHaveCorrectPermissionsToEditUsersRemotelyText)
                End If

                .AddToLog(PlayoutStringResources.ReadingUserSummaryReportText, AppLogItemStruct.SourceTypeEnum.serrc, RemoteLogging.LoggingLevelEnum.Low)
                ' The report reads from the caller's own directory database, not a shared one.
                Dim report As New UsersSummaryReport With {.DirectoryDatabase = connection.DirectoryDatabase}
                report.SilentMode = True

                ' CreateReportWorkAsync fills this caller-owned list in place. The same list is
                ' returned on success, so an empty report gives an empty list rather than Nothing.
                Dim items As New List(Of ReportItem)
                Try
                    Await report.CreateReportWorkAsync(items)
                    Return New ObjectResult(Of List(Of ReportItem))(items)
                Catch ex As Exception
                    Return New ObjectResult(Of List(Of ReportItem))(ex)
                End Try
            End With

        Catch ex As Exception
            ' This catches anything outside the inner try, including a failed lookup or a Nothing
            ' connection at the With block, and reports it as a connection that couldn't be found.
            DebugMode.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of List(Of ReportItem))(ex)
        End Try
    End Function

#End Region

#Region "Admin - ClearUserOTPKey()"

    ''' <summary>
    ''' Gated exactly like the report call, then clears the stored OTP key for the given contact
    ''' reference.
    ''' </summary>
    Public Async Function ClearUserOTPKey(contactReference As Integer) As Task(Of BooleanResult) Implements IDirectorySr.ClearUserOTPKey
        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With connection
                .UpdateMessageReceivedDate()

                If .StationId < 0 Then
                    DebugMode.Append(DatabaseResources.NoStationSelectedText)
                    Return New BooleanResult(False, DatabaseResources.NoStationSelectedText)
                End If
                If Not .CanRemoteManageDirectory Then
                    DebugMode.Append("Does not have Manage Directory feature")
                    Return New BooleanResult(False, RESStringResources.StationNotEnabledForRemoteDirectoryManagementText)
                End If
                If .DirectoryDatabase Is Nothing OrElse .MyriadUser?.DirectoryPermissions Is Nothing Then
                    DebugMode.Append("Not logged in")
                    Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotLoggedInText)
                End If
                If Not .MyriadUser.DirectoryPermissions.CanEditUsersAnywhere Then
                    DebugMode.Append("Doesn't have CanEditUsersAnywhere permissions")
                    Return New BooleanResult(False, PlayoutStringResources.DontHaveCorrectPermissionsToEditUsersRemotelyText)
                End If

                Try
                    ' Passing Nothing as the new key is what clears it. The Boolean reports
                    ' whether the change succeeded.
                    Dim ok As Boolean = Await .DirectoryDatabase.ChangeUserOTPKeyAsync(contactReference, Nothing)

                    ' The login name is read whether or not the clear succeeded and is used only
                    ' in the log text. If the result is Nothing or blank, the number is used
                    ' instead, so contact 42 with no name logs as "42".
                    Dim loginNameResult As StringResult = Await .DirectoryDatabase.ReadContactLoginNameAsync(contactReference)
                    Dim contactText As String = If(String.IsNullOrWhiteSpace(loginNameResult?.Result), contactReference.ToString, loginNameResult.Result)

                    ' A failed clear is logged but still returned as a plain False, with no
                    ' message attached.
                    If ok Then
                        .AddToLog(String.Format(PlayoutStringResources.ClearingOTPInformationForContactValueText, contactText), AppLogItemStruct.SourceTypeEnum.serrc, RemoteLogging.LoggingLevelEnum.Low)
                    Else
                        .AddToLog(String.Format(PlayoutStringResources.FailedClearingOTPInformationForContactValueText, contactText), AppLogItemStruct.SourceTypeEnum.serrc, RemoteLogging.LoggingLevelEnum.Low)
                    End If

                    Return New BooleanResult(ok)
                Catch ex As Exception
                    Return New BooleanResult(False, ex)
                End Try
            End With

        Catch ex As Exception
            DebugMode.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New BooleanResult(False, ex)
        End Try
    End Function

#End Region

End Class
