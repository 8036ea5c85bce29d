' Serves station records to remote clients through SignalR hub calls, one to read a station by id
' and one to update an existing station. Each call finds the caller's remote connection by its
' SignalR connection id, marks it as having just received a message, applies its checks in a fixed
' order and only then touches the Myriad database. Outcomes go back to the client wrapped in an
' ObjectResult, never as thrown exceptions. A refusal carries a fail message, and an unexpected
' exception is caught and returned inside the result.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging

Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)

#Region "Station"

    Public Async Function ReadStationInfo(stationId As Integer) As Task(Of ObjectResult(Of StationInfo)) Implements IStationSr.ReadStationInfo
        ___BRDebug.EnterMethod2(DebugMode.Verbose, "")

        Try
            ' If the lookup returns Nothing, the next call raises a NullReferenceException, which
            ' the Catch turns into a failed result.
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            remoteConnection.UpdateMessageReceivedDate()

            If remoteConnection.MyriadDatabase Is Nothing Then
                ___BRDebug.ReportError(RESStringResources.CouldntFindConnectionErrorText, PlayoutStringResources.ReadingAStationRequiresAnOpenMyriadDatabaseText, True)
                Return New ObjectResult(Of StationInfo)(Nothing, PlayoutStringResources.ReadingAStationRequiresAnOpenMyriadDatabaseText)
            End If

            Dim stationInfo = Await remoteConnection.MyriadDatabase.ReadStationInfoAsync(stationId, True)

            ' Access is checked against the database name and the StationId of the record that was
            ' read. When no station matches, stationInfo is Nothing, this check is skipped, and a
            ' successful result holding Nothing is returned.
            If (stationInfo IsNot Nothing) AndAlso (Not remoteConnection.MyriadUser.MyriadPermissions.CanUserAccessStation(remoteConnection.MyriadDatabase.DatabaseName, stationInfo.StationId)) Then
                Return New ObjectResult(Of StationInfo)(Nothing, PlayoutStringResources.NoPermissionToAccessThisStationText)
            End If

            ___BRDebug.Append2(___BRDebug.DebugMode, $"Result {stationInfo?.ToString()}")
            Return New ObjectResult(Of StationInfo)(stationInfo)
        Catch ex As Exception
            ' Any failure after entry, including a missing connection or a database error, ends
            ' here with the exception placed in the result.
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of StationInfo)(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "")
        End Try
    End Function

    ''' <summary>
    ''' Attempt to update an existing StationInfo object.
    ''' </summary>
    Public Async Function WriteStationInfo(params As IStationSr.WriteStationInfoParams) As Task(Of ObjectResult(Of StationInfo)) Implements IStationSr.WriteStationInfo
        ___BRDebug.EnterMethod2(DebugMode.Verbose, "")

        Try
            ' A missing params object or a missing StationInfo is rejected before any connection
            ' lookup.
            If params?.StationInfo Is Nothing Then Return New ObjectResult(Of StationInfo)() With {.FailMessage = PlayoutStringResources.NoInfoObjectWasSuppliedText}

            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            remoteConnection.UpdateMessageReceivedDate()

            ' The remote-admin gate runs before any user permission check, and each rejection is
            ' written to the connection's log.
            If Not remoteConnection.CanRemoteAdminister Then
                remoteConnection.AddToLog(PlayoutStringResources.RejectedWriteStationInfoRemoteAdminNotEnabled, AppLogItemStruct.SourceTypeEnum.Server, LoggingLevelEnum.Off)
                Return New ObjectResult(Of StationInfo)() With {.FailMessage = RemoteResources.RemoteAdminFeaturesNotEnabledErrorText}
            End If

            ' A missing user, permission set or General section is reported as not logged in, so
            ' the CanEditDatabaseSettings test below never meets Nothing.
            If remoteConnection.MyriadUser?.MyriadPermissions?.General Is Nothing Then Return New ObjectResult(Of StationInfo)() With {.FailMessage = GeneralResources.NotLoggedInText}
            If Not remoteConnection.MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
                ___BRDebug.Append("Doesn't have CanEditDatabaseSettings permissions", DebugMode.Verbose, DebugIndent.None)
                Return New ObjectResult(Of StationInfo)() With {.FailMessage = PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText}
            End If

            ' Reading the stored station first means this method only updates existing stations.
            ' An id with no record is refused with a formatted message naming that id.
            Dim stationInfo = Await remoteConnection.MyriadDatabase.ReadStationInfoAsync(params.StationInfo.StationId, True)

            If stationInfo Is Nothing Then
                ___BRDebug.Append($"Station {params.StationInfo.StationId} does not exist so cannot be updated.", DebugMode.Verbose, DebugIndent.None)
                Return New ObjectResult(Of StationInfo)() With {.FailMessage = String.Format(PlayoutStringResources.StationIDDoesNotExistInThisDatabaseText, params.StationInfo.StationId, params.StationInfo.ToString())}
            End If

            Dim result = remoteConnection.MyriadDatabase.WriteStationInfo(params.StationInfo)

            If CommonMethods.IsSuccess(result) Then
                remoteConnection.AddToLog(String.Format(PlayoutStringResources.WriteStationInfoValueText, params.StationInfo.ToString()))
                ' On success the client gets back the object it sent, not a fresh read from the
                ' database.
                Return New ObjectResult(Of StationInfo)(params.StationInfo)
            Else
                remoteConnection.AddToLog(String.Format(PlayoutStringResources.FaliedToWriteStationInfoValueText, params.StationInfo.ToString(), result?.FailOrExceptionMessage()))
                ' The failed write result is passed back so its fail or exception message reaches
                ' the client.
                Return New ObjectResult(Of StationInfo)(result)
            End If
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of StationInfo)(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "")
        End Try
    End Function

#End Region 'Station

End Class
