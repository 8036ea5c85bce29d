' Lets a remote connection take part in split playout on the selected station over SignalR: it can
' release its controller role, register or unregister as a slave split player, or read the split
' manager's status. Every method first requires authentication, an open database, a selected
' station and a station split manager of type SplitManager, in that order. Failures come back as
' result objects rather than exceptions. The split manager's controller semaphore orders
' controller release against any other use of that lock. Slave registration links the split
' manager, the SplitPlayers dictionary, event handlers and the station's SignalR group, all keyed
' by the connection id.
Option Explicit On

Imports System.Collections.Concurrent
Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports GaldeLio.MyriadPlayout6d.My.Resources
Imports GaldeLio.MyriadCore6.Messages
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCore6.Connections.Messages
Imports GaldeLio.MyriadDatabaseCore6.Library
Imports GaldeLio.MyriadDatabaseCore6.Schedule
Imports GaldeLio.MyriadDatabaseCore6.OnAirControl
Imports GaldeLio.MyriadDatabaseCore6.Segues
Imports GaldeLio.MyriadDatabaseCore6.Shows
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Decks
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadCore6.Connections.SignalR
Imports GaldeLio.MyriadCore6.Connections.SignalR.Messages

Namespace Connections.SignalR
    Partial Public Class PlayoutManager
        Inherits EngineManagerBase(Of IPlayoutManagerCallback)
        Implements IPlayoutManager

        ''' <inheritdoc/>
        Public Async Function SplitsUnRegisterAsController() As Task(Of BooleanResult) Implements IPlayoutManager.SplitsUnRegisterAsController
            ___BRDebug.EnterMethod2(DebugMode.SignalR, "", "SplitsUnRegisterAsController", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2063)

            ' Each failed precondition returns a false result carrying the matching resource text
            ' and logs the exit reason. Nothing is thrown and no state is changed.
            If IsAuthenticated() = False Then
                ___BRDebug.ExitMethod2(DebugMode.SignalR, GeneralResources.NotAuthenticatedText, "SplitsUnRegisterAsController", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2066)
                Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
            End If

            If My.Application?.MyriadDatabase Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.SignalR, "No database", "SplitsUnRegisterAsController", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2070)
                Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)
            End If

            Dim st = GetSelectedStation()
            If st Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.SignalR, DatabaseResources.StationNotOpenText, "SplitsUnRegisterAsController", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2076)
                Return New BooleanResult(False, DatabaseResources.StationNotOpenText)
            End If
            Dim sm = TryCast(st.SplitManager, SplitManager)
            ' TryCast gives Nothing when the station's split manager is not a SplitManager, and
            ' TypeOf Nothing IsNot SplitManager is True, so this one test rejects both a missing
            ' and a foreign manager.
            If TypeOf sm IsNot SplitManager Then
                ___BRDebug.ExitMethod2(DebugMode.SignalR, "Not configured with a Split Manager", "SplitsUnRegisterAsController", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2082)
                Return New BooleanResult(False, PlayoutStringResources.NotConfiguredWithSplitManagerText)
            End If

            ' Waits at most 10000 ms. A timeout returns before the Try block, so the Finally never
            ' releases a semaphore this call does not hold.
            If Await sm.SplitControllerLockSemaphore.WaitAsync(10000) = False Then
                ___BRDebug.ExitMethod2(DebugMode.SignalR, "Failed to get SplitControllerLockSemaphore", "SplitsUnRegisterAsController", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2091)
                Return New BooleanResult(False, PlayoutStringResources.FailedToUnregisterAsSplitControllerTimeoutWaitingForLockText)
            End If

            Try

                ' Only the connection currently registered as controller can clear the role. Any
                ' other caller gets success with nothing changed, so a repeated unregister is
                ' harmless.
                If sm.SplitController IsNot Nothing AndAlso
                    sm.SplitController.RemoteConnectionId.Equals(Context.ConnectionId) Then
                    sm.SplitController = Nothing
                    ' On a split station, clearing the controller always forces the connection
                    ' release. On any other station type, the release happens only if on-air
                    ' control has not been requested, so a pending request keeps the connection.
                    If st.StationInfo.StationType = StationTypeEnum.Split Then
                        Await sm.ReleaseConnectionAsync(ReleaseReasonEnum.Forced)
                    Else
                        If sm.OnAirControl.IsControlRequested = False Then
                            Await sm.ReleaseConnectionAsync(ReleaseReasonEnum.Forced)
                        End If
                    End If
                End If

                ___BRDebug.ExitMethod2(DebugMode.SignalR, "Success", "SplitsUnRegisterAsController", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2116)
                Return New BooleanResult(True)
            Catch ex As Exception
                ' Any exception in the release path becomes a failed result that carries both the
                ' reported text and the exception.
                Dim errorText = ___BRDebug.ReportError("releasing connections", ex, True, False)
                ___BRDebug.ExitMethod2(DebugMode.SignalR, errorText, "SplitsUnRegisterAsController", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 2121)
                Return New BooleanResult(errorText, ex)

            Finally
                ' Runs after success and after failure alike once the lock is held, so a throwing
                ' release cannot leave later controller calls waiting for the timeout.
                sm.SplitControllerLockSemaphore.Release()
            End Try

        End Function

        ''' <summary>
        ''' Registers the calling connection as a remote slave split player for the selected
        ''' station, or refreshes its status if it is already registered.
        ''' </summary>
        Public Async Function SplitsRegisterAsSlave(info As ISplitManager.SplitsRegisterInformation) As Task(Of BooleanResult) Implements IPlayoutManager.SplitsRegisterAsSlave
            If IsAuthenticated() = False Then
                Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
            End If

            If My.Application?.MyriadDatabase Is Nothing Then
                Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)
            End If

            Dim st = GetSelectedStation()
            If st Is Nothing Then Return New BooleanResult(False, DatabaseResources.StationNotOpenText)
            Dim sm = TryCast(st.SplitManager, SplitManager)
            If TypeOf sm IsNot SplitManager Then Return New BooleanResult(False, PlayoutStringResources.NotConfiguredWithSplitManagerText)

            Try
                ' An already-known connection only updates its reported status. It returns before
                ' any handlers are attached or group membership is added, so re-registering cannot
                ' duplicate them.
                Dim ps = sm.GetRemoteSlaveByContextId(Context.ConnectionId)
                If ps IsNot Nothing Then
                    ps.RemoteStatus = info.CurrentStatus
                    Return New BooleanResult(True)
                End If

                ' The player is keyed by the SignalR connection id and tied to the selected
                ' station's id.
                Dim psr As New RemoteSplitPlayer(Context.ConnectionId, info, st.StationInfo.StationId)

                If sm.AddSplit(psr) Then
                    ' Handlers are attached only when both the split manager and the SplitPlayers
                    ' dictionary accept the player. A connection id already in the dictionary
                    ' therefore never gets a second set of handlers.
                    If SplitPlayers.TryAdd(Context.ConnectionId, psr) Then
                        AddHandler psr.SendSplitGroupAction, AddressOf PlayoutManager.HandleSendSplitGroupAction
                        AddHandler psr.SendSplitBreakAction, AddressOf PlayoutManager.HandleSendSplitBreakAction
                        AddHandler psr.SendNowPlayingInformation, AddressOf HandleSendSplitNowPlayingInformation
                        AddHandler psr.SendCurrentShowInformation, AddressOf HandleSendCurrentShowInformation
                        AddHandler psr.SendSocialMessage, AddressOf HandleSendSocialMessage
                    End If
                End If

                ' The group name is derived from the station id, so messages sent to that
                ' station's split group reach this connection.
                Await Groups.Add(Context.ConnectionId, GetSplitManagerGroupName(st.StationInfo.StationId))

                ' Both sends are started without being awaited, so registration returns without
                ' waiting for the initial show and log item information to be delivered.
                psr.SendCurrentShowInfoAsync()
                psr.SendCurrentAndNextLogItemsAsync()

                Return New BooleanResult(True)
            Catch ex As Exception
                Return New BooleanResult(False, ex)

            End Try

        End Function

        ''' <summary>
        ''' Undoes slave registration in reverse order: split manager entry, then the SplitPlayers
        ''' dictionary entry, then group membership.
        ''' </summary>
        Public Async Function SplitsUnRegisterAsSlave() As Task(Of BooleanResult) Implements IPlayoutManager.SplitsUnRegisterAsSlave
            If IsAuthenticated() = False Then
                Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
            End If

            If My.Application?.MyriadDatabase Is Nothing Then
                Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)
            End If

            Dim st = GetSelectedStation()
            If st Is Nothing Then Return New BooleanResult(False, DatabaseResources.StationNotOpenText)
            Dim sm = TryCast(st.SplitManager, SplitManager)
            If TypeOf sm IsNot SplitManager Then Return New BooleanResult(False, PlayoutStringResources.NotConfiguredWithSplitManagerText)

            With sm
                Dim ps = .GetRemoteSlaveByContextId(Context.ConnectionId)
                If ps IsNot Nothing Then
                    ' A connection that never registered has no remote slave entry, and the
                    ' removal is simply skipped.
                    .RemoveSplit(ps)
                End If

                ' Called even when no slave was found, so a dictionary entry left behind without a
                ' split manager entry is still cleared.
                RemoveSplitPlayer(Context.ConnectionId)
            End With

            Try
                ' Only the group removal is inside the Try. A failure there is returned as a
                ' failed result after the local entries have already been removed.
                Await Groups.Remove(Context.ConnectionId, GetSplitManagerGroupName(st.StationInfo.StationId))

                Return New BooleanResult(True)
            Catch ex As Exception
                Return New BooleanResult(False, ex)

            End Try

        End Function

        ''' <summary>
        ''' Returns the split manager's current status object through the same precondition checks
        ''' as the registration calls, with Nothing as the value on failure.
        ''' </summary>
        Public Async Function SplitsGetSplitStatus() As Task(Of ObjectResult(Of SplitStatus)) Implements IPlayoutManager.SplitsGetSplitStatus
            Dim sm As SplitManager
            If IsAuthenticated() = False Then
                Return New ObjectResult(Of SplitStatus)(Nothing, GeneralResources.NotAuthenticatedText)
            End If

            If My.Application?.MyriadDatabase Is Nothing Then
                Return New ObjectResult(Of SplitStatus)(Nothing, DatabaseResources.NoDatabaseOpenText)
            End If

            Dim st = GetSelectedStation()
            If st Is Nothing Then Return New ObjectResult(Of SplitStatus)(Nothing, DatabaseResources.StationNotOpenText)
            sm = TryCast(st.SplitManager, SplitManager)
            If TypeOf sm IsNot SplitManager Then Return New ObjectResult(Of SplitStatus)(Nothing, PlayoutStringResources.NotConfiguredWithSplitManagerText)

            Try
                ' Awaits an already completed task so the Async function contains an await. No
                ' work is deferred here.
                Await Task.CompletedTask

                Return New ObjectResult(Of SplitStatus)(sm.SplitManagerStatus)

            Catch ex As Exception
                Return New ObjectResult(Of SplitStatus)(ex)

            End Try

        End Function

    End Class

End Namespace
