' Exposes SignalR hub methods that let a remote client read a media player's active loop,
' quick-play or quick-cue a media item, and register as a splits controller at a playout location.
' Every method first finds the caller's RemoteConnection from the hub's connection id and stamps
' its last-message time. It then checks that the playout client exists and is connected, returning
' a failed result with a message otherwise. Reads come from the local copy of media-engine state,
' while actions are forwarded over the playout client's hub proxy and their results are passed
' back.
Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Json
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.STATIONS_DATA_STRUCTURE
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadRemote6.Core.News
Imports Newtonsoft.Json
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports FishyFlip.Models
Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of Core.ICallbackSr)


#Region "GaldeLio.MyriadPlayoutCore6.Connections.RES.IMediaSr"
    Public Async Function GetActiveLoopAsync(playerReference As Integer) As Task(Of ObjectResult(Of MediaLoopTiming)) Implements IMediaSr.GetActiveLoopAsync

        ' No other Await appears in this function, so this one completes at once and the body runs
        ' synchronously, with the result wrapped in an already-finished task.
        Await Task.CompletedTask

        Try
            ' Any exception from this lookup or from the calls after it, outside the inner Try,
            ' ends in the outer Catch and is reported with the could-not-find-connection text.
            Dim mypRemoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            mypRemoteConnection.UpdateMessageReceivedDate()

            If mypRemoteConnection.PlayoutRemoteManagerClient Is Nothing Then
                Return New ObjectResult(Of MediaLoopTiming)(Nothing, PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            ElseIf mypRemoteConnection.PlayoutRemoteManagerClient.IsConnected = False Then
                Return New ObjectResult(Of MediaLoopTiming)(Nothing, PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
            ElseIf mypRemoteConnection.PlayoutRemoteManagerClient.MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then
                Return New ObjectResult(Of MediaLoopTiming)(Nothing, PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)
            Else
                ' An invalid playerReference, or a player with no state, throws here and comes
                ' back as an error result without going through ReportError.
                Try
                    Return New ObjectResult(Of MediaLoopTiming)(mypRemoteConnection.PlayoutRemoteManagerClient.MediaEngineRemote.RemoteMediaPlayers.Players(playerReference).State.ActiveLoop)
                Catch ex As Exception
                    Return New ObjectResult(Of MediaLoopTiming)(ex)
                End Try

            End If

        Catch ex As Exception
            ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of MediaLoopTiming)(ex)
        Finally
        End Try

    End Function
    ''' <summary>
    ''' Checks the connection like GetActiveLoopAsync, but the play happens at the playout location,
    ''' and the remote result is logged before it is returned.
    ''' </summary>
    Public Async Function QuickPlayMediaItem(mediaId As Integer, params As QuickPlayParams) As Task(Of IntegerResult) Implements IMediaSr.QuickPlayMediaItem

        Try
            Dim mypConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            mypConnection.UpdateMessageReceivedDate()

            If mypConnection.PlayoutRemoteManagerClient Is Nothing Then
                ' The value 0 goes with a message in place of a real result when there is no
                ' playout connection.
                Return New IntegerResult(0, PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            ElseIf mypConnection.PlayoutRemoteManagerClient.IsConnected = False Then
                Return New IntegerResult(0, PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
            Else
                ' The string names the method invoked on the playout location's hub, and the
                ' arguments are sent in this order, so both must match what that side expects.
                Dim mypRetVal As IntegerResult = Await mypConnection.PlayoutRemoteManagerClient.HubProxy.Invoke(Of IntegerResult)("QuickPlayMediaItem", mediaId, params)
                ' Writes an entry to the connection's log giving the media id and the returned
                ' result, formatted through the resource text.
                mypConnection.AddToLog(String.Format(PlayoutStringResources.QuickPlayItemValueSuccessText, mediaId, mypRetVal), MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.Connection, LoggingLevelEnum.Normal)
                Return mypRetVal
            End If

        Catch ex As Exception
            ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New IntegerResult(0, ex)
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Mirrors QuickPlayMediaItem step for step, differing only in the remote method name and the
    ''' log text.
    ''' </summary>
    Public Async Function QuickCueMediaItem(mediaId As Integer, params As QuickPlayParams) As Task(Of IntegerResult) Implements IMediaSr.QuickCueMediaItem

        Try
            Dim mypConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            mypConnection.UpdateMessageReceivedDate()

            If mypConnection.PlayoutRemoteManagerClient Is Nothing Then
                Return New IntegerResult(0, PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            ElseIf mypConnection.PlayoutRemoteManagerClient.IsConnected = False Then
                Return New IntegerResult(0, PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
            Else
                Dim mypRetVal As IntegerResult = Await mypConnection.PlayoutRemoteManagerClient.HubProxy.Invoke(Of IntegerResult)("QuickCueMediaItem", mediaId, params)
                mypConnection.AddToLog(String.Format(PlayoutStringResources.QuickCueItemValueSuccessText, mediaId, mypRetVal), MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.Connection, LoggingLevelEnum.Normal)
                Return mypRetVal
            End If

        Catch ex As Exception
            ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New IntegerResult(0, ex)
        Finally
        End Try

    End Function
#End Region

#Region "Nexgen Functions"

    ''' <summary>
    ''' Forwards the registration details unchanged to the playout location and returns its
    ''' BooleanResult as is, without logging it.
    ''' </summary>
    Public Async Function SplitsRegisterAsController(info As ISplitManager.SplitsRegisterInformation) As Task(Of BooleanResult) Implements ISplitManager.SplitsRegisterAsController


        Try
            Dim myRemoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            myRemoteConnection.UpdateMessageReceivedDate()

            If myRemoteConnection.PlayoutRemoteManagerClient Is Nothing Then
                Return New BooleanResult(False, PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            ElseIf myRemoteConnection.PlayoutRemoteManagerClient.IsConnected = False Then
                Return New BooleanResult(False, PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
            Else
                Return Await myRemoteConnection.PlayoutRemoteManagerClient.HubProxy.Invoke(Of BooleanResult)("SplitsRegisterAsController", info)
            End If

        Catch ex As Exception
            ' Uses the three-argument ReportError overload, unlike the other methods here, which
            ' pass Nothing first and a trailing False.
            ReportError(RESStringResources.CouldntFindConnectionErrorText, ex, True)
            Return New BooleanResult(False, ex)
        Finally
        End Try


    End Function


#End Region

End Class
