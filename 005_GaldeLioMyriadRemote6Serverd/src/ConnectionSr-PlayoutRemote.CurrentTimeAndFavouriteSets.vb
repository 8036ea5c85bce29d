' Serves playout-related hub calls for one caller. Each method finds the caller's remote
' connection from the SignalR connection id and stamps it as recently active. It then answers
' either from a favourites model already held on that connection, or by forwarding the request to
' the playout location through that connection's client. Forwarding needs the playout client to
' exist and to report itself connected; if either is missing, the method returns a failed result
' with a localized message instead of throwing. Exceptions inside the Try blocks are caught and
' returned inside the result objects, so these failures reach callers as values rather than hub
' errors.
#If NOTUSINGEF = False Then
Imports System.Dynamic
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDirectoryCore6
Imports GaldeLio.MyriadCoreShared
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPublicData.Core
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements ICredentialsSr, IDatabaseSr, IFavouritesSr, News.INewsSr, INewsSr6, IOcpSr, IPlayHistorySr, IPlayoutManager, IReportsSr, IAnalysisSr, ISessionSr, IStationSr, ITasksSr, IVoiceTracksSr, ISecuritySr, IConnectionSr, IDirectorySr, IImporterGroupsSr, ILogSr, IMediaSr, IScheduleSr



    ''' <summary>
    ''' Has no local answer: the current time always comes from the playout location, so the method
    ''' checks that the client exists and is connected before forwarding.
    ''' </summary>
    Public Async Function GetCurrentTime() As Task(Of IPlayoutManager.CurrentTimeResult) Implements IPlayoutManager.GetCurrentTime
        Try
            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            With remoteConnection
                ' The received date is updated before the checks, so even a call that fails a
                ' precondition counts as activity on the connection.
                .UpdateMessageReceivedDate()
                If .PlayoutRemoteManagerClient Is Nothing Then Return New IPlayoutManager.CurrentTimeResult(My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
                If Not .PlayoutRemoteManagerClient.IsConnected Then Return New IPlayoutManager.CurrentTimeResult(My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
            End With

            ' Invoked by name, so the remote hub must expose a method spelled exactly
            ' GetCurrentTime that returns a compatible result; a mismatch shows up only at run
            ' time and is caught below.
            Return Await remoteConnection.PlayoutRemoteManagerClient.HubProxy.Invoke(Of IPlayoutManager.CurrentTimeResult)("GetCurrentTime")

        Catch ex As Exception
            ' Any exception, whether from the lookup, the checks or the remote call, becomes a
            ' failed result built from the exception.
            Return New IPlayoutManager.CurrentTimeResult(ex)
        End Try
    End Function

    Async Function FavouritesGetCurrentSet() As Task(Of ObjectResult(Of FavouritesSet)) Implements IFavouritesSr.FavouritesGetCurrentSet
        ___BRDebug.EnterMethod2(DebugMode.Verbose, "", "FavouritesGetCurrentSet", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 812)
        Try
            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            remoteConnection.UpdateMessageReceivedDate()

            ' A favourites model held on the connection takes precedence; when it is present, the
            ' answer is local and the playout client is neither consulted nor checked for
            ' connectivity.
            If remoteConnection.Favourites IsNot Nothing Then
                Dim f = remoteConnection.Favourites
                ' The Finally block also logs an exit, so this branch writes two exit trace
                ' entries.
                ___BRDebug.ExitMethod2(DebugMode.Verbose, "Returned from Favourites Model", "FavouritesGetCurrentSet", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 822)
                Return New ObjectResult(Of FavouritesSet)(f.CurrentSet)
            ElseIf remoteConnection.PlayoutRemoteManagerClient Is Nothing Then
                Return New ObjectResult(Of FavouritesSet)(Nothing, My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            Else
                With remoteConnection.PlayoutRemoteManagerClient
                    If Not .IsConnected Then Return New ObjectResult(Of FavouritesSet)(Nothing, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
                    ' The remote result is returned as received, so its own success state or fail
                    ' message passes straight through.
                    Return Await .HubProxy.Invoke(Of ObjectResult(Of FavouritesSet))("FavouritesGetCurrentSet")
                End With
            End If

        Catch ex As Exception
            ' Reports the exception with the connection-lookup message text, then returns it
            ' wrapped as a failed result.
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of FavouritesSet)(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "", "FavouritesGetCurrentSet", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 843)
        End Try
    End Function

    Async Function FavouritesGetSetsList(setsType As MyriadDatabaseCore6.DbCoreShared.FavouritesTypeEnum) As Task(Of ObjectResult(Of FavouritesSetList)) Implements IFavouritesSr.FavouritesGetSetsList
        ___BRDebug.EnterMethod2(DebugMode.Verbose, "", "FavouritesGetSetsList", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 848)
        Try
            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            remoteConnection.UpdateMessageReceivedDate()

            If remoteConnection.Favourites IsNot Nothing Then
                Dim f = remoteConnection.Favourites
                ___BRDebug.ExitMethod2(DebugMode.Verbose, "Returned from Favourites Model", "FavouritesGetSetsList", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 859)
                ' Picks the list by type; for example, Shared returns f.SharedSets. Any other enum
                ' value yields a result that carries only a fail message, without throwing.
                Select Case setsType
                    Case DbCoreShared.FavouritesTypeEnum.Network : Return New ObjectResult(Of FavouritesSetList)(f.NetworkSets)
                    Case DbCoreShared.FavouritesTypeEnum.Personal : Return New ObjectResult(Of FavouritesSetList)(f.PersonalSets)
                    Case DbCoreShared.FavouritesTypeEnum.Shared : Return New ObjectResult(Of FavouritesSetList)(f.SharedSets)
                    Case Else : Return New ObjectResult(Of FavouritesSetList)() With {.FailMessage = My.Resources.PlayoutStringResources.UnknownSetTypeErrorText}
                End Select
            ElseIf remoteConnection.PlayoutRemoteManagerClient Is Nothing Then
                Return New ObjectResult(Of FavouritesSetList)(Nothing, My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            Else
                With remoteConnection.PlayoutRemoteManagerClient
                    If Not .IsConnected Then Return New ObjectResult(Of FavouritesSetList)(Nothing, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
                    ' Unlike the current-set call, this uses the client's typed helper, which
                    ' returns a bare list; that list is wrapped here in a new ObjectResult rather
                    ' than passed through.
                    Dim sl As FavouritesSetList = Await .FavouritesGetSetsListAsync(setsType)
                    Return New ObjectResult(Of FavouritesSetList)(sl)
                End With
            End If

        Catch ex As Exception
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of FavouritesSetList)(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "", "FavouritesGetSetsList", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 896)
        End Try
    End Function
End Class
#End If
