' Creates and deletes stations for a remote caller over SignalR. Each method resolves the caller's
' connection, refreshes its message-received date, and then applies the same two gates in order:
' remote administration must be enabled on the connection, and the user must hold
' CanEditDatabaseSettings. Creation refuses a station id that the database already knows. Deletion
' refuses ids of zero or below, and ids that Azure storage lists when it is connected. Both
' methods hand the database layer's result back to the caller unchanged and add a log line.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadCore6
Imports Microsoft.AspNet.SignalR
Imports Newtonsoft.Json
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports Newtonsoft.Json.Linq

Partial Public Class ConnectionSr

#Region "CreateStationWithParams"
    Public Async Function CreateStationWithParams(params As MyriadDatabase.CreateStationParams) As Task(Of BooleanResult) Implements IConnectionSr.CreateStationWithParams
        ___BRDebug.EnterMethod2(DebugMode)

        Try
            ' This check runs before the connection lookup, so a request with no params or no
            ' StationInfo touches nothing else.
            If params?.StationInfo Is Nothing Then Return New BooleanResult() With {.FailMessage = PlayoutStringResources.NoInfoObjectWasSuppliedText}

            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            With connection
                .UpdateMessageReceivedDate()

                ' The remote-admin gate comes before the permission check, and each rejection here
                ' is written to the connection's log.
                If Not .CanRemoteAdminister Then
                    connection.AddToLog(PlayoutStringResources.RejectedCreateStationRemoteAdminNotEnabledText)
                    Return New BooleanResult(False, My.Resources.RemoteResources.RemoteAdminFeaturesNotEnabledErrorText)
                End If

                ' There is no system-account exemption here, so even a system account needs
                ' CanEditDatabaseSettings to create a station.
                If .MyriadUser Is Nothing OrElse .MyriadUser.MyriadPermissions Is Nothing OrElse .MyriadUser.MyriadPermissions.General Is Nothing Then
                    Return New BooleanResult() With {.FailMessage = My.Resources.GeneralResources.NotLoggedInText}
                ElseIf Not .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
                    ___BRDebug.Append("Doesn't have CanEditDatabaseSettings permissions")
                    Return New BooleanResult(False, PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText)
                End If

                ' Any non-Nothing station info means the id is taken. The failure message includes
                ' the existing station's text, so the caller can see what is in the way.
                Dim existingStationInfo = Await .MyriadDatabase.ReadStationInfoAsync(params.StationInfo.StationId)
                If Not existingStationInfo Is Nothing Then
                    ___BRDebug.Append($"Station {params.StationInfo.StationId} already exists")
                    Return New BooleanResult(False, String.Format(PlayoutStringResources.StationValueAlreadyExistsInThisDatabaseText, params.StationInfo.StationId, existingStationInfo.ToString()))
                End If

                ' When result is Nothing, result?.Result is Nothing and the If treats it as False.
                ' The log line is skipped and Nothing is returned.
                Dim result = Await .MyriadDatabase.CreateStationAsync(params, Nothing)
                If result?.Result Then
                    connection.AddToLog(String.Format(PlayoutStringResources.CreatedNewStationValueText, params.StationInfo.ToString))
                End If

                ___BRDebug.Append2(___BRDebug.DebugMode, $"Result {result?.ToString}")
                Return result
            End With
        Catch ex As Exception
            ' ReportError's return value becomes the first argument of the failed result, together
            ' with the exception.
            Dim err = ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True)
            Return New BooleanResult(err, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode)
        End Try
    End Function

#End Region

#Region "DeleteStation"
    Public Async Function DeleteStation(stationId As Integer) As Task(Of BooleanResult) Implements IConnectionSr.DeleteStation
        ___BRDebug.EnterMethod2(DebugMode, $"Stationid: {stationId}")

        Try
            ' Zero and negative ids are rejected before any connection lookup or permission check.
            If stationId <= 0 Then
                ___BRDebug.ExitMethod2(DebugMode, "Invalid station id/0")
                Return New BooleanResult() With {.FailMessage = PlayoutStringResources.CannotDeleteStationZeroText}
            End If

            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            With connection
                .UpdateMessageReceivedDate()

                ' The remote-admin and permission gates match those in CreateStationWithParams,
                ' but each has its own delete-specific rejection texts.
                If Not .CanRemoteAdminister Then
                    connection.AddToLog(PlayoutStringResources.RejectedDeleteStationRemoteAdminNotEnabledText)
                    Return New BooleanResult(False, My.Resources.RemoteResources.RemoteAdminFeaturesNotEnabledErrorText)
                End If

                If .MyriadUser Is Nothing OrElse .MyriadUser.MyriadPermissions Is Nothing OrElse .MyriadUser.MyriadPermissions.General Is Nothing Then
                    Return New BooleanResult() With {.FailMessage = My.Resources.GeneralResources.NotLoggedInText}
                ElseIf Not .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
                    ___BRDebug.Append("Doesn't have CanEditDatabaseSettings permissions")
                    Return New BooleanResult(False, PlayoutStringResources.DontHaveCorrectPermissionsToEditDatabaseSettingsCannotDeleteAStationText)
                End If

                ' The cloud check runs only while Azure storage is connected. Otherwise the
                ' deletion goes ahead without it.
                If AzureStorage.IsConnected() Then
                    Dim result = Await AzureStorage.ReadStationIdsAsync()
                    ' A missing list or missing HasItems counts as no required ids. For example,
                    ' if the list holds 1 and 3 and stationId is 3, the deletion is refused.
                    If If(result?.Result?.HasItems, False) AndAlso result.Result.Any(Function(id) id = stationId) Then
                        'If this station is required then DON'T DELETE IT
                        Dim msg = String.Format(PlayoutStringResources.StationIDRequiredByMyriadCloudCannotBeDeletedText, stationId)
                        ___BRDebug.Append(msg)
                        Return New BooleanResult(False, msg)
                    End If
                End If

                ' Success and failure are both logged, and on failure the log includes the
                ' result's fail or exception message.
                Dim result2 = Await .MyriadDatabase.DeleteStationAsync(stationId)
                If result2?.Result Then
                    connection.AddToLog(String.Format(PlayoutStringResources.DeletedStationValueText, stationId))
                Else
                    connection.AddToLog(String.Format(PlayoutStringResources.FailedToDeleteStationValueText, stationId, result2?.FailOrExceptionMessage))
                End If

                ' The database result is returned as is, so the caller sees its message, or
                ' Nothing if the call returned none.
                Return result2
            End With
        Catch ex As Exception
            Dim err = ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True)
            Return New BooleanResult(err, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode)
        End Try
    End Function
#End Region

End Class
