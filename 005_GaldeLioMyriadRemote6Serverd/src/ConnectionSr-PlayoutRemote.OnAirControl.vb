' Lets a remote caller read, request and release on-air control at a playout location. Each of the
' three hub methods follows the same path. It looks up the caller's RemoteConnection by its
' SignalR connection id and refreshes that connection's received-message date. It then requires a
' playout manager client that exists and is connected, and awaits the matching async call on it.
' Failures come back as result objects that carry either a resource message or the caught
' exception, not as errors thrown to the caller. Debug output marks entry and exit around every
' call.
Imports System.Threading.Tasks

Imports GaldeLio.Common6
Imports GaldeLio.Common6.EventArguments
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.OnAirControl
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6.Clients
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.ModGeneral
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks

Partial Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)

    Public Async Function OnAirControlGetStatus() As Task(Of ObjectResult(Of StatusEnum))
        DebugOutput(DebugMode.Enter, "", "OnAirControlGetStatus")
        Try

            ' The lookup and the date refresh both come before the playout checks, so a request
            ' that is later rejected still counts as activity on the connection.
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()
            ' The two early returns use different messages: one for a playout location that was
            ' never opened, and one for a location that was opened but is not connected now.
            If connection.PlayoutRemoteManagerClient Is Nothing Then
                ' No status is supplied here; the caller has to read the message to learn why.
                Return New ObjectResult(Of StatusEnum)(Nothing, My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            End If

            Dim client As PlayoutManagerClient = connection.PlayoutRemoteManagerClient
            If Not client.IsConnected Then
                Return New ObjectResult(Of StatusEnum)(Nothing, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
            End If

            ' The status comes straight from the playout location; this method neither caches nor
            ' changes it.
            Dim status As StatusEnum = Await client.GetOnAirControlStatusAsync()
            Return New ObjectResult(Of StatusEnum)(status)

        Catch ex As Exception
            ' Any exception, whether from the connection lookup or from the playout call, is
            ' reported with the same couldn't-find-connection text. It is then returned inside the
            ' result instead of propagating to the hub caller.
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of StatusEnum)(ex)
        Finally
            ' Finally also runs on the early returns, so every Enter debug line gets a matching
            ' Leave.
            DebugOutput(DebugMode.Leave, "", "OnAirControlGetStatus")
        End Try
    End Function

    ''' <summary>
    ''' Try to establish on air control for sending notifications and playlist updates
    ''' </summary>
    Public Async Function OnAirControlRequest() As Task(Of BooleanResult)
        DebugOutput(DebugMode.Enter, "", "OnAirControlRequest")
        Try

            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()
            If connection.PlayoutRemoteManagerClient Is Nothing Then
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            End If

            Dim client As PlayoutManagerClient = connection.PlayoutRemoteManagerClient
            If Not client.IsConnected Then
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
            End If

            ' The boolean the playout location answers with is passed back as the result's value.
            Dim success As Boolean = Await client.RequestOnAirControlAsync()
            Return New BooleanResult(success)

        Catch ex As Exception
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New BooleanResult(False, ex)
        Finally
            DebugOutput(DebugMode.Leave, "", "OnAirControlRequest")
        End Try
    End Function

    ''' <summary>
    ''' Release on air control for sending notifications and playlist updates
    ''' </summary>
    Public Async Function OnAirControlRelease() As Task(Of BooleanResult)
        DebugOutput(DebugMode.Enter, "", "OnAirControlRelease")
        Try

            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()
            If connection.PlayoutRemoteManagerClient Is Nothing Then
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            End If

            Dim client As PlayoutManagerClient = connection.PlayoutRemoteManagerClient
            If Not client.IsConnected Then
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
            End If

            ' The release mirrors the request and returns the location's boolean unchanged.
            Dim success As Boolean = Await client.ReleaseOnAirControlAsync()
            Return New BooleanResult(success)

        Catch ex As Exception
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New BooleanResult(False, ex)
        Finally
            DebugOutput(DebugMode.Leave, "", "OnAirControlRelease")
        End Try
    End Function

End Class
