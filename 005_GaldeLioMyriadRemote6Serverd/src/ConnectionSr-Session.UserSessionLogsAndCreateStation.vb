' Serves remote-administration reads of per-user session history logs and keeps an older
' station-creation entry point on the SignalR hub. Each log method finds the caller's
' RemoteConnection by the SignalR connection id and records that a message arrived. It then
' checks, in order, for a selected station, the CanRemoteAdminister feature and directory view
' permissions. Every outcome goes back as an ObjectResult holding data, a message or an exception
' rather than being thrown. The listing call returns bare file names, which the item-reading call
' accepts back as logName and resolves under the same logging base path.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadRemote6.Core.News

Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)
    Implements IVoiceTracksSr
    Implements ICredentialsSr
    Implements IDatabaseSr
    Implements IFavouritesSr
    Implements INewsSr
    Implements INewsSr6
    Implements IOcpSr
    Implements IPlayHistorySr
    Implements IPlayoutManager
    Implements IReportsSr
    Implements IAnalysisSr
    Implements ISessionSr
    Implements IStationSr
    Implements ITasksSr
    Implements IConnectionSr
    Implements MyriadPlayoutCore6.Connections.RES.IDirectorySr
    Implements IImporterGroupsSr
    Implements MyriadPlayoutCore6.Connections.RES.ILogSr
    Implements MyriadPlayoutCore6.Connections.RES.IMediaSr
    Implements MyriadPlayoutCore6.Connections.RES.IScheduleSr
    Implements ISecuritySr

#Region "Session Logs"

    ''' <summary>
    ''' Lists the session-history log file names for username, or returns a message explaining which
    ''' gate refused the request.
    ''' </summary>
    Public Async Function ReadAvailableUserSessionLogs(ByVal username As String) As Task(Of ObjectResult(Of List(Of String))) Implements MyriadPlayoutCore6.Connections.RES.ILogSr.ReadAvailableUserSessionLogs
        Debug.EnterMethod()
        Try
            ' If no connection is registered for this id and Nothing comes back, the next line
            ' throws and the outer Catch reports it with the couldn't-find-connection text.
            Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            conn.UpdateMessageReceivedDate()

            ' A negative StationId is treated as no station selected; the Await completes at once
            ' and only gives the Async method an await.
            If conn.StationId < 0 Then
                Await Task.CompletedTask
                Debug.Append(DatabaseResources.NoStationSelectedText)
                Return New ObjectResult(Of List(Of String))(Nothing, DatabaseResources.NoStationSelectedText)
            End If
            If Not conn.CanRemoteAdminister Then
                Debug.Append("Does not have CanRemoteAdminister feature")
                Return New ObjectResult(Of List(Of String))(Nothing, RESStringResources.StationNotEnabledForRemoteAdministrationText)
            End If

            ' The permission block runs only when a directory database exists and the user, cast
            ' to Contact, has a permissions object. A Nothing MyriadUser makes the ?. chain yield
            ' Nothing, so the method skips to the not-logged-in reply.
            If Not conn.DirectoryDatabase Is Nothing AndAlso Not CType(conn.MyriadUser, Directory6.Contact)?.DirectoryPermissions Is Nothing Then
                If Not CType(conn.MyriadUser, Directory6.Contact).DirectoryPermissions.CanViewUserHistory Then
                    Debug.Append("Doesn't have CanViewUserHistory permissions")
                    Return New ObjectResult(Of List(Of String))(Nothing, PlayoutStringResources.DontHavePermissionsToSeeUserHistoryCannotSeeRemoteEditSessionLogsText)
                End If

                conn.AddToLog(String.Format(PlayoutStringResources.ReadingAvailableRemoteEditSessionLogNamesForUserValueText, username), AppLogItemStruct.SourceTypeEnum.Action, RemoteLogging.LoggingLevelEnum.Action)
                Try
                    ' Files are filtered by username and the UserSessionHistory flag under the
                    ' logging base path; a Nothing result leaves the returned list empty rather
                    ' than failing.
                    Dim files As List(Of String) = AppLog.GetAllFiles(My.MyWpfExtension.Application.LoggingBasePath, username, AppLog.FileFlags.UserSessionHistory, Nothing)
                    Dim result As New List(Of String)
                    If Not files Is Nothing Then
                        For Each file In files
                            ' Only the file name is returned, so clients never see server
                            ' directories and pass this name back to ReadUserSessionLogItems.
                            result.Add(IO.Path.GetFileName(file))
                        Next
                    End If
                    Return New ObjectResult(Of List(Of String))(result)
                Catch ex As Exception
                    ' Failures inside the read are logged at Minimal level and returned as an
                    ' exception result, so the outer Catch's connection error text is not used for
                    ' them.
                    conn.AddToLog(String.Format(PlayoutStringResources.FailedToReadRemoteEditSessionLogNamesValueText, ex.ToString), AppLogItemStruct.SourceTypeEnum.Action, RemoteLogging.LoggingLevelEnum.Minimal)
                    Return New ObjectResult(Of List(Of String))(ex)
                End Try
            End If

            ' Reached when there is no directory database or no permissions object.
            Debug.Append("Not logged in")
            Return New ObjectResult(Of List(Of String))(Nothing, Localisation.My.Resources.GeneralResources.NotLoggedInText)
        Catch ex As Exception
            Debug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of List(Of String))(ex)
        Finally
            Debug.ExitMethod()
        End Try
    End Function

    ''' <summary>
    ''' Reads the entries of one named session log with the same gates, in the same order, as the
    ''' listing method.
    ''' </summary>
    Public Async Function ReadUserSessionLogItems(ByVal username As String, logName As String) As Task(Of ObjectResult(Of List(Of AppLogItemStruct))) Implements MyriadPlayoutCore6.Connections.RES.ILogSr.ReadUserSessionLogItems
        Debug.EnterMethod()
        Try
            Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            conn.UpdateMessageReceivedDate()

            If conn.StationId < 0 Then
                Await Task.CompletedTask
                Debug.Append(DatabaseResources.NoStationSelectedText)
                Return New ObjectResult(Of List(Of AppLogItemStruct))(Nothing, DatabaseResources.NoStationSelectedText)
            End If
            If Not conn.CanRemoteAdminister Then
                Debug.Append("Does not have CanRemoteAdminister feature")
                Return New ObjectResult(Of List(Of AppLogItemStruct))(Nothing, RESStringResources.StationNotEnabledForRemoteAdministrationText)
            End If

            If Not conn.DirectoryDatabase Is Nothing AndAlso Not CType(conn.MyriadUser, Directory6.Contact)?.DirectoryPermissions Is Nothing Then
                If Not CType(conn.MyriadUser, Directory6.Contact).DirectoryPermissions.CanViewUserHistory Then
                    Debug.Append("Doesn't have CanViewUserHistory permissions")
                    Return New ObjectResult(Of List(Of AppLogItemStruct))(Nothing, PlayoutStringResources.DontHavePermissionsToSeeUserHistoryCannotSeeRemoteEditSessionLogsText)
                End If

                ' Here username appears only in this log entry; the file read is chosen by logName
                ' alone.
                conn.AddToLog(String.Format(PlayoutStringResources.ReadingAvailableRemoteEditSessionLogItemsForUserValueText, username), AppLogItemStruct.SourceTypeEnum.Action, RemoteLogging.LoggingLevelEnum.Action)
                Try
                    ' GetFileName keeps only the last path segment, so "sub\x.log" becomes "x.log"
                    ' and the read stays directly under LoggingBasePath.
                    Dim result As List(Of AppLogItemStruct) = AppLog.ReadLogItems(IO.Path.Combine(My.MyWpfExtension.Application.LoggingBasePath, IO.Path.GetFileName(logName)), True)
                    Return New ObjectResult(Of List(Of AppLogItemStruct))(result)
                Catch ex As Exception
                    conn.AddToLog(String.Format(PlayoutStringResources.FailedToReadRemoteEditSessionLogItemsValueText, ex.ToString), AppLogItemStruct.SourceTypeEnum.Action, RemoteLogging.LoggingLevelEnum.Minimal)
                    Return New ObjectResult(Of List(Of AppLogItemStruct))(ex)
                End Try
            End If

            Debug.Append("Not logged in")
            Return New ObjectResult(Of List(Of AppLogItemStruct))(Nothing, Localisation.My.Resources.GeneralResources.NotLoggedInText)
        Catch ex As Exception
            Debug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of List(Of AppLogItemStruct))(ex)
        Finally
            Debug.ExitMethod()
        End Try
    End Function

#End Region

#Region "User Management"

    ''' <summary>
    ''' Obsolete with True makes any compiled call to this an error; it remains to satisfy
    ''' ISessionSr and only wraps info in a CreateStationParams.
    ''' </summary>
    <Obsolete("Use CreateStationWithParams instead", True)>
    Public Async Function CreateStation(info As StationInfo) As Task(Of BooleanResult) Implements ISessionSr.CreateStation
        Return Await CreateStationWithParams(New MyriadDatabase.CreateStationParams With {.StationInfo = info})
    End Function

#End Region

End Class
