' Looks up the caller's connection by its SignalR connection id, checks its security info,
' permissions and open station database, then reads the location and returns its LiveRoomId,
' reporting each failure as a StringResult.
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadNewsDatabaseCore6

#If BR_LIVE Then
Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IVoiceTracksSr, ICredentialsSr, IDatabaseSr, IFavouritesSr, News.INewsSr, INewsSr6, IOcpSr, IPlayHistorySr
    Implements IConnectionSr, MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager, IReportsSr, IAnalysisSr, ISessionSr, IStationSr, MyriadTasks.ITasksSr, MyriadPlayoutCore6.Connections.RES.IDirectorySr, IImporterGroupsSr, MyriadPlayoutCore6.Connections.RES.ILogSr, MyriadPlayoutCore6.Connections.RES.IMediaSr, MyriadPlayoutCore6.Connections.RES.IScheduleSr, ISecuritySr

    ''' <summary>
    ''' Work out what Live room to open for a given location
    ''' </summary>
    Public Async Function GetLiveRoomIdForLocation(locationId As Integer) As Task(Of StringResult)
        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            ' The null-conditional chain gives the no-security-info result when the user, the
            ' permissions or the General section is missing, instead of throwing.
            If (connection.MyriadUser?.MyriadPermissions?.General Is Nothing) Then Return New StringResult(Nothing, Core.My.Resources.RESStringResources.NoSecurityInfoText)

            ' A system account skips both checks; anyone else needs both flags, so
            ' CanUsePlayoutRemote True with CanUseMyriadAnywhereLive False is refused.
            If (connection.MyriadUser.MyriadPermissions.General.CanUsePlayoutRemote = False OrElse connection.MyriadUser.MyriadPermissions.General.CanUseMyriadAnywhereLive = False) AndAlso (Not connection.MyriadUser.IsSystemAccount) Then Return New StringResult(Nothing, Core.My.Resources.RESStringResources.UserNoPermissionToConnectText)

            If (connection.MyriadDatabase Is Nothing) Then
                Return New StringResult(Nothing, Core.My.Resources.RESStringResources.NoOpenStationDatabaseText)
            End If

            Dim location = Await connection.MyriadDatabase.ReadLocationInfoAsync(locationId,True)
            ' A location that could not be read gives an error result instead of failing on
            ' LiveRoomId.
            If(location Is Nothing) Then Return New StringResult(Nothing, Core.My.Resources.RESStringResources.LocationCouldNotBeReadText)
            Return New StringResult(location.LiveRoomId)
        Catch exception As Exception
            ' Exceptions from the lookup or the database read are reported here and returned
            ' inside the result, not thrown to the client.
            ___BRDebug.ReportError(Nothing, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, exception, True, False)
            Return New StringResult(Nothing, exception)
        End Try
    End Function

End Class
#End If
