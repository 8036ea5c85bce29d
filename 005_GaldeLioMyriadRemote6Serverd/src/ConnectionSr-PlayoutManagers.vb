' Part of a SignalR hub class that lets a remote client reach station details at a playout
' location through a per-connection record. Each station method looks that record up by the
' SignalR connection id and stamps its last-message date. It then checks that a playout manager
' client exists and is connected before it reads or relays anything. A missing or disconnected
' client yields a failed result with a localized message rather than an exception, and caught
' exceptions also become failed results. Two session methods sit here too: plain credential
' authentication is always refused, while the app-typed variant defers to the shared login routine
' for the calling connection.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadRemote6.Core.News
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements _
        IConnectionSr, ISessionSr, _
        IDatabaseSr, ICredentialsSr, INewsSr6, _
        IOcpSr, IPlayHistorySr, ITasksSr, IReportsSr, IAnalysisSr, _
        IVoiceTracksSr, IFavouritesSr, INewsSr, _
        IPlayoutManager, ISecuritySr, ILogSr, IMediaSr, IScheduleSr, IStationSr, IDirectorySr, _
        IImporterGroupsSr


#Region " Properties "

#Region " Current locations, stations and user "

    ''' <summary>
    ''' Returns all current station details
    ''' </summary>
    Public Async Function StationGetOpenStations() As Task(Of ObjectResult(Of List(Of StationInfo))) Implements IStationSr.StationGetOpenStations
        Dim connSr As RemoteConnection
        Dim playoutManagerClient As PlayoutManagerClient

        ' Enter and exit tracing are paired, with the exit in Finally, so it is logged on every
        ' return path, including the early returns and the Catch branches.
        ___BRDebug.EnterMethod2(DebugMode.Verbose, "", "StationGetOpenStations", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 517)

        Try
            ' If no record matches the connection id, either this lookup or the next line fails,
            ' and the outer Catch reports it using the could-not-find-connection text.
            connSr = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            ' Every hub method here refreshes this date first, before any check can return early,
            ' so even a rejected call counts as activity on the connection.
            connSr.UpdateMessageReceivedDate()

            ' Only this method also requires an open station database. The checks run in order,
            ' database then client then connection, so when several are missing the caller sees
            ' the first message only.
            If connSr.MyriadDatabase Is Nothing Then
                Return New ObjectResult(Of List(Of StationInfo))(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.NoOpenStationDatabaseText)
            End If

            If connSr.PlayoutRemoteManagerClient Is Nothing Then
                Return New ObjectResult(Of List(Of StationInfo))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            End If

            playoutManagerClient = connSr.PlayoutRemoteManagerClient
            ' The client object can outlive its link to the playout location, so existing is not
            ' enough and the live connection state is checked separately.
            If Not playoutManagerClient.IsConnected Then
                Return New ObjectResult(Of List(Of StationInfo))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
            End If

            'Stations
            Dim items As List(Of StationInfo) = Nothing
            Try
                ' This relays the call to the playout location by hub method name, so the string
                ' must match the method name there. A null reply leaves items as Nothing, and the
                ' method still returns a result built from Nothing. A failed relay returns an error
                ' result.
                Dim itemResult = Await playoutManagerClient.HubProxy.Invoke(Of ObjectResult(Of List(Of StationInfo)))("StationGetOpenStations")
                If (Not itemResult Is Nothing) Then items = itemResult.Result
            Catch ex As Exception
                ' A failed relay is returned straight to the caller without the ReportError
                ' logging that the outer Catch performs.
                Return New ObjectResult(Of List(Of StationInfo))(ex)
            End Try
            ' Only the Result part of the relayed reply is kept, so any message carried in the
            ' reply itself is not passed on to the caller.
            Return New ObjectResult(Of List(Of StationInfo))(items)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of List(Of StationInfo))(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "", "StationGetOpenStations", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 551)
        End Try

    End Function

    ''' <summary>
    ''' Returns the current enabler information
    ''' </summary>
    Public Async Function StationGetSelectedEnablerCodeInfo() As Task(Of ObjectResult(Of StationEnablerCodeInfo)) Implements IStationSr.StationGetSelectedEnablerCodeInfo
        ___BRDebug.EnterMethod2(DebugMode.Verbose, "", "StationGetSelectedEnablerCodeInfo", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 597)
        ' Awaiting an already completed task lets this Async method compile without any real
        ' await, so it finishes synchronously.
        Await Task.CompletedTask

        Try
            Dim connSr = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connSr.UpdateMessageReceivedDate()

            'Is there a player client connection?
            If connSr.PlayoutRemoteManagerClient Is Nothing Then
                Return New ObjectResult(Of StationEnablerCodeInfo)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            End If

            'Does the player client still have a connection?
            Dim playoutCliSr = connSr.PlayoutRemoteManagerClient
            ' Same two-stage check as the other station methods: the client must exist and must
            ' still be connected.
            If Not playoutCliSr.IsConnected Then
                Return New ObjectResult(Of StationEnablerCodeInfo)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
            End If

            'Get result
            Return New ObjectResult(Of StationEnablerCodeInfo)(playoutCliSr.RemoteStationEnablerCodeInformation)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of StationEnablerCodeInfo)(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "", "StationGetSelectedEnablerCodeInfo", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 623)
        End Try
    End Function

    ''' <summary>
    ''' Changes station for this connection
    ''' </summary>
    ''' <param name="stationId">The id of the station to change to</param>
    Public Async Function ChangeStation(stationId As Integer) As Task(Of BooleanResult) Implements IStationSr.ChangeStation
        ___BRDebug.EnterMethod2(DebugMode.Verbose, "", "ChangeStation", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 657)

        Try
            ' The station change applies to the playout client owned by this connection's record,
            ' not to other sessions.
            Dim connSr = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connSr.UpdateMessageReceivedDate()

            'Is there a player client connection?
            If connSr.PlayoutRemoteManagerClient Is Nothing Then
                Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            End If

            'Does the player client still have a connection?
            Dim playoutCliSr = connSr.PlayoutRemoteManagerClient
            If Not playoutCliSr.IsConnected Then
                Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
            End If

            'Change station
            Dim changeStationResult As Boolean
            Try
                ' The Boolean from the playout client is passed through unchanged, so False here
                ' means the playout side declined the change, not that the call failed.
                changeStationResult = Await playoutCliSr.ChangeStationAsync(stationId)
                Return New BooleanResult(changeStationResult)
            Catch ex As Exception
                ' Exceptions from the change itself are returned as a failed result with the
                ' exception attached, and are not logged through ReportError.
                Return New BooleanResult(False, ex)
            End Try
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "", "ChangeStation", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 683)
        End Try
    End Function

#End Region

#End Region


#Region " Properties "

#Region " Session "

    ''' <summary>
    ''' Rejects authentication by credentials alone; callers must use the login method instead
    ''' </summary>
    Public Async Function Authenticate(username As String, passwordMd5 As String) As Task(Of BooleanResult) Implements ISessionSr.Authenticate
        ' The arguments are ignored, so this always returns False with a message pointing callers
        ' to the login call.
        Await Task.CompletedTask
        Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.AuthenticationNotAllowedUseRESLoginMethodCallText)
    End Function

    ''' <summary>
    ''' Authenticates the callback address with the specified credentials using the specified app type
    ''' </summary>
    Public Async Function AuthenticateWithApplicationType(username As String, passwordMd5 As String, appType As ClientApplicationTypeEnum) As Task(Of BooleanResult) Implements ISessionSr.AuthenticateWithApplicationType
        ' The connection id is written to the console on each call before login runs.
        Console.WriteLine("Auth: {0}", Context.ConnectionId)
        ' The connection id is passed as the session key, so the login binds to the calling
        ' SignalR connection. Username and MD5 password are forwarded unchanged along with the
        ' application type.
        Return Await LoginInternalAsync(username, passwordMd5, Nothing, False, appType, Context.ConnectionId)
    End Function

#End Region

#End Region

End Class
