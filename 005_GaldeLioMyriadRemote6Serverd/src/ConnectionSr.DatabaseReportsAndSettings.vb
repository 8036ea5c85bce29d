' Serves two read-only reports (database file statistics and station information) and a database
' settings write to remote SignalR clients. Each report method finds the caller's session from the
' SignalR connection id, then runs the same gate checks in a fixed order before it builds a report
' over the session's Myriad database. The report fills a fresh ReportItem list. Rejections and
' failures come back inside an ObjectResult instead of being thrown to the client. The settings
' write hands off to WriteDatabaseSettingsWithParams with default parameters.
Imports System.Security.Cryptography
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Reports
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.Extensions
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports System.Threading.Tasks

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IVoiceTracksSr, MyriadPlayoutCore6.ICredentialsSr, MyriadRemote6.Core.IDatabaseSr, IFavouritesSr, Core.News.INewsSr, INewsSr6, IOcpSr, IPlayHistorySr, IPlayoutManager, IReportsSr, IAnalysisSr, ISessionSr, MyriadPlayoutCore6.IStationSr, Core.MyriadTasks.ITasksSr, IConnectionSr, MyriadPlayoutCore6.Connections.RES.IDirectorySr, IImporterGroupsSr, MyriadPlayoutCore6.Connections.RES.ILogSr, MyriadPlayoutCore6.Connections.RES.IMediaSr, MyriadPlayoutCore6.Connections.RES.IScheduleSr, ISecuritySr


#Region "Reports"
    ''' <summary>
    ''' Returns the file statistics report lines for the caller's station. A refusal carries a
    ''' resource message and a Nothing payload.
    ''' </summary>
    Public Async Function ReadDatabaseFileStatsReport() As Task(Of ObjectResult(Of List(Of ReportItem))) Implements MyriadRemote6.Core.IDatabaseSr.ReadDatabaseFileStatsReport
        Try
            ' If the lookup throws, or gives Nothing so the first member access fails, control
            ' lands in the outer Catch, which reports it as a connection that could not be found.
            Dim fromSession = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            With fromSession
                ' Runs before any gate, so even a call that is then refused refreshes the
                ' session's received date.
                .UpdateMessageReceivedDate()

                ' Gates are checked in order and the first failure decides the message. A caller
                ' with no station who is also not logged in gets the no-station text. Zero counts
                ' as a selected station; only negative ids are refused.
                If .StationId < 0 Then
                    ___BRDebug.Append(DatabaseResources.NoStationSelectedText, DebugMode.Remote, DebugIndent.None)
                    Return New ObjectResult(Of List(Of ReportItem))(Nothing, DatabaseResources.NoStationSelectedText)
                End If

                If Not .CanRemoteAdminister Then
                    ___BRDebug.Append("Does not have Remote Administration feature", DebugMode.Remote, DebugIndent.None)
                    Return New ObjectResult(Of List(Of ReportItem))(Nothing, RESStringResources.StationNotEnabledForRemoteAdministrationText)
                End If

                ' The null-conditional makes a missing MyriadUser count as not logged in. That
                ' lets the permission check below dereference MyriadUser without a null error.
                If .DirectoryDatabase Is Nothing OrElse .MyriadUser?.DirectoryPermissions Is Nothing Then
                    ___BRDebug.Append("Not logged in", DebugMode.Remote, DebugIndent.None)
                    Return New ObjectResult(Of List(Of ReportItem))(Nothing, GeneralResources.NotLoggedInText)
                End If

                ' Either permission is enough; only a user lacking both settings permissions is
                ' refused.
                If Not .MyriadUser.MyriadPermissions.General.CanEditApplicationSettings AndAlso Not .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
                    ___BRDebug.Append("Doesn't have CanEditApplicationSettings/DatabaseSettings permissions", DebugMode.Remote, DebugIndent.None)
                    Return New ObjectResult(Of List(Of ReportItem))(Nothing, PlayoutStringResources.DontHaveCorrectPermissionsToEditAppOrDatabaseSettingsText)
                End If

                .AddToLog("Reading database file statistics report", AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)

                ' The report reads from the session's database through StationDatabase.
                Dim report As New Database.DatabaseFileStatsReport With {
                    .SilentMode = True,
                    .StationDatabase = fromSession.MyriadDatabase
                }
                Dim items As New List(Of ReportItem)

                ' Report failures are wrapped with the exception but skip the outer Catch, so they
                ' are not passed to ReportError.
                Try
                    ' The report appends its lines into items, which becomes the payload on
                    ' success.
                    Await report.CreateReportWorkAsync(items, Nothing, Nothing)

                    Return New ObjectResult(Of List(Of ReportItem))(items)
                Catch ex As Exception
                    Return New ObjectResult(Of List(Of ReportItem))(ex)
                End Try
            End With
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of List(Of ReportItem))(ex)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same gate sequence and error shape as the file statistics report. Only the log text
    ''' and the report type differ.
    ''' </summary>
    Public Async Function ReadStationInformationReport() As Task(Of ObjectResult(Of List(Of ReportItem))) Implements MyriadRemote6.Core.IDatabaseSr.ReadStationInformationReport
        Try
            Dim fromSession = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            With fromSession
                .UpdateMessageReceivedDate()

                If .StationId < 0 Then
                    ___BRDebug.Append(DatabaseResources.NoStationSelectedText, DebugMode.Remote, DebugIndent.None)
                    Return New ObjectResult(Of List(Of ReportItem))(Nothing, DatabaseResources.NoStationSelectedText)
                End If

                If Not .CanRemoteAdminister Then
                    ___BRDebug.Append("Does not have Remote Administration feature", DebugMode.Remote, DebugIndent.None)
                    Return New ObjectResult(Of List(Of ReportItem))(Nothing, RESStringResources.StationNotEnabledForRemoteAdministrationText)
                End If

                If .DirectoryDatabase Is Nothing OrElse .MyriadUser?.DirectoryPermissions Is Nothing Then
                    ___BRDebug.Append("Not logged in", DebugMode.Remote, DebugIndent.None)
                    Return New ObjectResult(Of List(Of ReportItem))(Nothing, GeneralResources.NotLoggedInText)
                End If

                If Not .MyriadUser.MyriadPermissions.General.CanEditApplicationSettings AndAlso Not .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
                    ___BRDebug.Append("Doesn't have CanEditApplicationSettings/DatabaseSettings permissions", DebugMode.Remote, DebugIndent.None)
                    Return New ObjectResult(Of List(Of ReportItem))(Nothing, PlayoutStringResources.DontHaveCorrectPermissionsToEditAppOrDatabaseSettingsText)
                End If

                ' The log entry is written only after every gate has passed, so refused calls
                ' leave no log line here.
                .AddToLog(PlayoutStringResources.ReadingStationInfoReportText, AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)

                ' This report takes the database through its MyriadDatabase property rather than
                ' StationDatabase.
                Dim report As New Station.StationInformationReport With {.MyriadDatabase = fromSession.MyriadDatabase, .SilentMode = True}
                Dim items As New List(Of ReportItem)

                Try
                    ' A failure here returns the exception in the result, the same as in the file
                    ' statistics report.
                    Await report.CreateReportWorkAsync(items, Nothing, Nothing)

                    Return New ObjectResult(Of List(Of ReportItem))(items)
                Catch ex As Exception
                    Return New ObjectResult(Of List(Of ReportItem))(ex)
                End Try
            End With
        Catch ex As Exception
            ' Reached when the session lookup or any gate check throws, rather than when the
            ' report itself fails.
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of List(Of ReportItem))(ex)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Interface entry point with no options. It passes a default-constructed
    ''' WriteDatabaseSettingsParams so both write paths share one implementation.
    ''' </summary>
    Public Async Function WriteDatabaseSettings(settings As DatabaseSettings) As Task(Of BooleanResult) Implements MyriadRemote6.Core.IDatabaseSr.WriteDatabaseSettings
        Return Await WriteDatabaseSettingsWithParams(settings, New MyriadRemote6.Core.IDatabaseSr.WriteDatabaseSettingsParams())
    End Function
End Class
