' Serves SignalR hub calls that read, save and delete presets of a given type and build a software
' version summary report for the caller's connection. Each method finds the caller's
' RemoteConnection from the SignalR connection id and refreshes its last message date. It then
' runs guard checks in a fixed order and returns a result object carrying a message instead of
' throwing. Only after the guards pass does it touch connection.MyriadDatabase. Any exception,
' including one raised while finding or using the connection, is reported through Debug and
' returned inside the result.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Net.Mail
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadCore6.CurrentEvents
Imports GaldeLio.MyriadCore6.Periodic
Imports GaldeLio.MyriadCore6.Tasks
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Links
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.Presets
Imports GaldeLio.MyriadDatabaseCore6.RemoteConnections
Imports GaldeLio.MyriadDatabaseCore6.Reports
Imports GaldeLio.MyriadMediaEngineCore6.AppLogItemStruct
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements INewsSr6, IConnectionSr, ICredentialsSr, GaldeLio.MyriadRemote6.Core.News.INewsSr, IDirectorySr, ILogSr, IMediaSr, IScheduleSr, ISecuritySr, IVoiceTracksSr, IFavouritesSr, ITasksSr, IReportsSr, IAnalysisSr, IOcpSr, IStationSr, IDatabaseSr, ISessionSr, IImporterGroupsSr, IPlayoutManager, IPlayHistorySr


#Region "Presets"

    ''' <summary>
    ''' Returns the preset list from Presets.ReadPresets unchanged, so an empty or failed read is
    ''' passed to the caller exactly as that method builds it.
    ''' </summary>
    Async Function ReadPresets(ByVal presetType As PresetTypeEnum) As Task(Of ObjectResult(Of List(Of PresetItem))) Implements IDatabaseSr.ReadPresets
        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionid(Context.ConnectionId)

            ' This runs before any guard, so rejected calls still refresh the connection's last
            ' message date.
            connection.UpdateMessageReceivedDate()

            ' A negative StationId means no station is chosen, for example -1. The station check
            ' comes before the login check, so a caller with neither gets the no-station message.
            If connection.StationId < 0 Then
                Debug.Append(DatabaseResources.NoStationSelectedText)
                Return New ObjectResult(Of List(Of PresetItem))(Nothing, DatabaseResources.NoStationSelectedText)
            End If

            ' If MyriadUser is Nothing, the ?. operator yields Nothing and the call counts as not
            ' logged in. If MyriadUser is not a Contact, DirectCast throws and the outer Catch
            ' handles it.
            If connection.DirectoryDatabase Is Nothing OrElse DirectCast(connection.MyriadUser, Contact)?.DirectoryPermissions Is Nothing Then
                Await Task.CompletedTask
                Debug.Append("Not logged in")
                Return New ObjectResult(Of List(Of PresetItem))(Nothing, GeneralResources.NotLoggedInText)
            End If

            Return Presets.ReadPresets(connection.MyriadDatabase, presetType)
        Catch ex As Exception
            ' Every exception here, whatever its cause, is reported with the same
            ' could-not-find-connection text.
            Debug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True)
            Return New ObjectResult(Of List(Of PresetItem))(ex)
        End Try
    End Function

    ''' <summary>
    ''' Saves one preset and writes an Entry-level log line naming the preset type and PresetName,
    ''' but only after a successful save.
    ''' </summary>
    Async Function SavePreset(presetType As PresetTypeEnum, preset As PresetItem) As Task(Of BooleanResult) Implements IDatabaseSr.SavePreset
        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionid(Context.ConnectionId)

            connection.UpdateMessageReceivedDate()

            If connection.StationId < 0 Then
                Debug.Append(DatabaseResources.NoStationSelectedText)
                Return New BooleanResult(False, DatabaseResources.NoStationSelectedText)
            End If

            If connection.DirectoryDatabase Is Nothing OrElse DirectCast(connection.MyriadUser, Contact)?.DirectoryPermissions Is Nothing Then
                Debug.Append("Not logged in")
                Return New BooleanResult(False, GeneralResources.NotLoggedInText)
            End If
            Dim result As BooleanResult

            Select Case presetType
                Case Presets.PresetTypeEnum.AutoComplete
            End Select
            ' The save goes to the station's MyriadDatabase, while the login check above looks at
            ' DirectoryDatabase and the user's directory permissions.
            result = Presets.SavePreset(connection.MyriadDatabase, presetType, preset)

            ' The log line is written only when Result is True. A Nothing result skips logging and
            ' is returned as it is.
            If result?.Result Then
                ' This reads preset.PresetName, so a Nothing preset that got this far would throw
                ' here and end in the Catch.
                connection.AddToLog(String.Format(PlayoutStringResources.SavedValuePresetValueText, presetType, preset.PresetName), SourceTypeEnum.Application, RemoteLogging.LoggingLevelEnum.Entry)
                Await Task.CompletedTask
            End If

            Return result
        Catch ex As Exception
            Debug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True)
            Return New BooleanResult(ex)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a preset by name, following the same guard, log and error flow as SavePreset.
    ''' </summary>
    Async Function DeletePreset(presetType As PresetTypeEnum, presetName As String) As Task(Of BooleanResult) Implements IDatabaseSr.DeletePreset
        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionid(Context.ConnectionId)

            connection.UpdateMessageReceivedDate()

            If connection.StationId < 0 Then
                Debug.Append(DatabaseResources.NoStationSelectedText)
                Return New BooleanResult(False, DatabaseResources.NoStationSelectedText)
            End If

            If connection.DirectoryDatabase Is Nothing OrElse DirectCast(connection.MyriadUser, Contact)?.DirectoryPermissions Is Nothing Then
                Debug.Append("Not logged in")
                Return New BooleanResult(False, GeneralResources.NotLoggedInText)
            End If
            Dim result As BooleanResult

            Select Case presetType
                Case Presets.PresetTypeEnum.AutoComplete
            End Select
            result = Presets.DeletePreset(connection.MyriadDatabase, presetType, presetName)

            ' The delete is logged only when Result is True. False or Nothing results are returned
            ' without a log entry.
            If result?.Result Then
                connection.AddToLog(String.Format(PlayoutStringResources.DeletedValuePresetValueText, presetType, presetName), SourceTypeEnum.Application, RemoteLogging.LoggingLevelEnum.Entry)
                Await Task.CompletedTask
            End If

            Return result
        Catch ex As Exception
            Debug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True)
            Return New BooleanResult(ex)
        End Try
    End Function

#End Region

#Region "Reports"

    ''' <summary>
    ''' Builds the software version summary report behind four guards checked in order: station
    ''' selected, remote administration enabled, logged in, and setting permissions.
    ''' </summary>
    Async Function ReadSoftwareVersionSummaryReport() As Task(Of ObjectResult(Of List(Of ReportItem))) Implements IReportsSr.ReadSoftwareVersionSummaryReport
        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionid(Context.ConnectionId)
            With connection
                .UpdateMessageReceivedDate()

                If .StationId < 0 Then
                    Debug.Append(DatabaseResources.NoStationSelectedText)
                    Return New ObjectResult(Of List(Of ReportItem))(Nothing, DatabaseResources.NoStationSelectedText)
                End If

                ' The remote administration check comes before the login check, so a station
                ' without that feature refuses even callers who are logged in.
                If .CanRemoteAdminister = False Then
                    Debug.Append("Does not have Remote Administration feature")
                    Return New ObjectResult(Of List(Of ReportItem))(Nothing, RESStringResources.StationNotEnabledForRemoteAdministrationText)
                End If

                If .DirectoryDatabase Is Nothing OrElse DirectCast(.MyriadUser, Contact)?.DirectoryPermissions Is Nothing Then
                    Debug.Append("Not logged in")
                    Return New ObjectResult(Of List(Of ReportItem))(Nothing, GeneralResources.NotLoggedInText)
                End If

                ' The request is refused only when both permissions are False. A user who can edit
                ' application settings but not database settings still gets the report. Because
                ' the login check above has already passed, MyriadUser is known to be set here.
                If .MyriadUser.MyriadPermissions.General.CanEditApplicationSettings = False AndAlso .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings = False Then
                    Debug.Append("Doesn't have CanEditApplicationSettings/DatabaseSettings permissions")
                    Return New ObjectResult(Of List(Of ReportItem))(Nothing, PlayoutStringResources.DontHaveCorrectPermissionsToEditAppOrDatabaseSettingsText)
                End If

                .AddToLog(PlayoutStringResources.ReadingSoftwareVersionReportText, SourceTypeEnum.Application, RemoteLogging.LoggingLevelEnum.Detailed)

                ' The report works against the connection's own station database.
                Dim report As New Database.SoftwareVersionSummaryReport() With {.MyriadDatabase = connection.MyriadDatabase}
                report.SilentMode = True
                Dim reportItems As New List(Of ReportItem)

                Try
                    ' CreateReportWorkAsync fills reportItems in place, and that same list is
                    ' returned once the await completes.
                    Await report.CreateReportWorkAsync(reportItems, Nothing, Nothing)
                    Return New ObjectResult(Of List(Of ReportItem))(reportItems)
                Catch ex As Exception
                    ' Report failures are returned to the caller without a Debug report, unlike
                    ' the outer Catch, which does report.
                    Return New ObjectResult(Of List(Of ReportItem))(ex)
                End Try
            End With
        Catch ex As Exception
            Debug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True)
            Return New ObjectResult(Of List(Of ReportItem))(ex)
        End Try
    End Function

#End Region

End Class
