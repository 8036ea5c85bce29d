' Serves station export configuration to remote clients through two SignalR hub methods on the
' connection hub. Each method finds the caller's RemoteConnection by the SignalR connection id and
' refreshes its message-received date. It then requires, in order, remote administration, a
' logged-in user with general permissions, and the CanEditDatabaseSettings permission.
' ReadAvailableStationExportInfo also needs an existing station with SchedulePlus enabled, and it
' reduces that station family's export settings to summary records. ReadStationExportSettings
' returns one export's full settings as the database layer gives them.
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.ExtensionMethods
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports GaldeLio.MyriadRemote6.Serverd.ClientTracking
Imports GaldeLio.MyriadDatabaseCore6.StationExports

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

#Region "Stations"

    Public Async Function ReadAvailableStationExportInfo(stationId As Integer) As Task(Of ObjectResult(Of List(Of IStationSr.AvailableStationExportInfo))) Implements IStationSr.ReadAvailableStationExportInfo

        Try

            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            ' This runs before the permission checks, so the date is updated even for requests
            ' that are then rejected.
            remoteConnection.UpdateMessageReceivedDate()

            ' Each rejection returns a failed ObjectResult with a message instead of throwing.
            ' Only this rejection and the SchedulePlus one are written to the connection log; the
            ' others go only to Dbg or return silently.
            If remoteConnection.CanRemoteAdminister = False Then
                remoteConnection.AddToLog(PlayoutStringResources.RejectedReadStationExportsRemoteAdministrationNotEnabledText, AppLogItemStruct.SourceTypeEnum.InvalidRequest, LoggingLevelEnum.Normal)
                Return New ObjectResult(Of List(Of IStationSr.AvailableStationExportInfo))(Nothing, RemoteResources.RemoteAdminFeaturesNotEnabledErrorText)
            End If

            ' The null-conditional chain treats a missing user, permissions object or general
            ' permissions block alike as not logged in.
            If remoteConnection.MyriadUser?.MyriadPermissions?.General Is Nothing Then
                Return New ObjectResult(Of List(Of IStationSr.AvailableStationExportInfo))() With {
                        .FailMessage = GeneralResources.NotLoggedInText
                    }
            End If

            If remoteConnection.MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings = False Then
                Dbg("Doesn't have CanEditDatabaseSettings permissions")
                Return New ObjectResult(Of List(Of IStationSr.AvailableStationExportInfo))(Nothing, PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText)
            End If

            Dim stationInfo = Await remoteConnection.MyriadDatabase.ReadStationInfoAsync(stationId, True)
            If stationInfo Is Nothing Then

                Dbg($"Station {stationId} does not exist")
                Return New ObjectResult(Of List(Of IStationSr.AvailableStationExportInfo))(Nothing, String.Format(PlayoutStringResources.StationValueDoesNotExistInThisDatabaseText, stationId))

            End If

            ' A null enabler record is treated the same as one with SchedulePlus switched off.
            Dim settings = Await remoteConnection.MyriadDatabase.ReadStationEnablerCodeAsync(stationId, True, False, True)

            If settings Is Nothing OrElse settings.SchedulePlus = False Then
                remoteConnection.AddToLog(PlayoutStringResources.RejectedReadStationExportsStationNotEnabledForMyriadScheduleProText, AppLogItemStruct.SourceTypeEnum.InvalidRequest, LoggingLevelEnum.Normal)
                Return New ObjectResult(Of List(Of IStationSr.AvailableStationExportInfo))(Nothing, PlayoutStringResources.StationNotEnabledForScheduleProText)
            End If

            ' Exports are looked up under the station's FamilySettingsStationId, not under the
            ' requested stationId.
            Dim result = Await remoteConnection.MyriadDatabase.ReadStationExportsAsync(stationInfo.FamilySettingsStationId, True)

            Dbg($"Result {result?.ToString()}")

            ' When the read returns nothing or has no list, the result is passed back wrapped
            ' rather than turned into an empty list, so any failure it carries reaches the client.
            If result?.Result Is Nothing Then Return New ObjectResult(Of List(Of IStationSr.AvailableStationExportInfo))(result)

            ' Only the export type, description, summary and supported features are copied; an
            ' empty export list gives an empty response.
            Dim response As New List(Of IStationSr.AvailableStationExportInfo)

            For Each settings1 As IStationExportSettings In result.Result

                Dim responseItem As New IStationSr.AvailableStationExportInfo() With {
                        .ExportType = settings1.ExportType,
                        .Description = settings1.Description,
                        .Summary = settings1.Summary,
                        .SupportedFeatures = settings1.SupportedFeatures
                    }
                response.Add(responseItem)

            Next

            Return New ObjectResult(Of List(Of IStationSr.AvailableStationExportInfo))(response)

        Catch ex As Exception

            ' Any exception raised in the Try block, including one from the database reads, ends
            ' up here and is returned as a failed result carrying the message and the exception.
            Dim message As String = ReportError(Nothing, "couldn't find connection", ex, True, True)
            Return New ObjectResult(Of List(Of IStationSr.AvailableStationExportInfo))(message, ex)

        End Try

    End Function

    Public Async Function ReadStationExportSettings(reference As Integer) As Task(Of ObjectResult(Of IStationExportSettings)) Implements IStationSr.ReadStationExportSettings

        Try

            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()

            If remoteConnection.CanRemoteAdminister = False Then
                remoteConnection.AddToLog(PlayoutStringResources.RejectedReadStationExportRemoteAdministrationNotEnabledText, AppLogItemStruct.SourceTypeEnum.InvalidRequest, LoggingLevelEnum.Normal)
                Return New ObjectResult(Of IStationExportSettings)(Nothing, RemoteResources.RemoteAdminFeaturesNotEnabledErrorText)
            End If

            ' This check covers a missing user, and the next one covers a user whose permissions
            ' or general permissions are missing. Both give the same not-logged-in message.
            If remoteConnection.MyriadUser Is Nothing Then
                Return New ObjectResult(Of IStationExportSettings)() With {
                        .FailMessage = GeneralResources.NotLoggedInText
                    }
            End If

            If remoteConnection.MyriadUser?.MyriadPermissions?.General Is Nothing Then
                Return New ObjectResult(Of IStationExportSettings)() With {
                        .FailMessage = GeneralResources.NotLoggedInText
                    }
            End If

            If remoteConnection.MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings = False Then
                Dbg("Doesn't have CanEditDatabaseSettings permissions")
                Return New ObjectResult(Of IStationExportSettings)(Nothing, PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText)
            End If

            ' reference selects a single export. The database result is returned unchanged, so its
            ' success value or failure message goes straight to the client.
            Dim result = Await remoteConnection.MyriadDatabase.ReadStationExportAsync(reference)

            Dbg($"Result {result?.ToString()}")

            Return result

        Catch ex As Exception

            Dim message As String = ReportError(Nothing, "couldn't find connection", ex, True, True)
            Return New ObjectResult(Of IStationExportSettings)(message, ex)

        End Try

    End Function

#End Region

End Class
