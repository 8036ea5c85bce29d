' Receives split notifications from remote slave connections and split group actions from the
' connection controller, as part of the playout SignalR hub. Each method checks the same things in
' the same order: authentication, an open database, a selected station, then the station's split
' manager. The first check that fails returns a failed BooleanResult carrying a resource message.
' The two notification methods find the remote slave registered under the caller's connection id
' and hand it the event. The action method checks that the caller is the connection controller,
' dispatches on the action type and turns any exception into a failed result.
Imports System.Collections.Concurrent

Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.Databases
Imports GaldeLio.MyriadPlayoutCore6.Models
Imports GaldeLio.MyriadPlayoutCore6.Players
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadDatabaseCore6.CartData
Imports GaldeLio.MyriadDatabaseCore6.Modeller
Imports System.Xml.Serialization
Imports GaldeLio.Common6.Sockets
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.PlayoutData
Imports GeneralResources = GaldeLio.MyriadPlayout6d.My.Resources.GeneralResources
Imports DatabaseResources = GaldeLio.MyriadPlayout6d.My.Resources.DatabaseResources
Imports PlayoutStringResources = GaldeLio.MyriadPlayout6d.My.Resources.PlayoutStringResources

Namespace Connections.SignalR


  Partial Public Class PlayoutManager
    Inherits EngineManagerBase(Of IPlayoutManagerCallback)
    Implements IPlayoutManager

    'Splits

    Public Async Function SplitsSplitGroupNotification(ByVal e As SplitGroupNotificationEventArgs) As Task(Of BooleanResult) _
      Implements IPlayoutManager.SplitsSplitGroupNotification

      If Not Me.IsAuthenticated() Then
        Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
      End If

      If My.Application?.MyriadDatabase Is Nothing Then
        Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)
      End If

      Dim activeStation As ActiveStationInfo = Me.GetSelectedStation()
      If activeStation Is Nothing Then
        Return New BooleanResult(False, DatabaseResources.StationNotOpenText)
      End If

      ' TryCast yields Nothing when the split manager is missing or is another ISplitManager
      ' implementation, and TypeOf is False for Nothing, so both cases fall through to the "not
      ' configured" result.
      Dim stationSplitManager As SplitManager = TryCast(activeStation.SplitManager, SplitManager)
      If TypeOf stationSplitManager Is SplitManager Then
        ' The lookup is keyed by this hub call's connection id, so only the slave registered for
        ' the calling connection receives the notification.
        Dim remoteSlave = stationSplitManager.GetRemoteSlaveByContextId(Me.Context.ConnectionId)

        ' When no slave matches the connection id, the event is dropped but the method still
        ' reports success below.
        remoteSlave?.HandlePlayerSplitGroupNotification(e)

        Return New BooleanResult(True)
      End If

      ' This completes at once; it gives this Async function an Await on the failure path, so the
      ' result is returned without yielding.
      Await Task.CompletedTask
      Return New BooleanResult(False, PlayoutStringResources.NotConfiguredWithSplitManagerText)
    End Function

    Public Async Function SplitsSplitBreakNotification(ByVal e As SplitBreakNotificationEventArgs) As Task(Of BooleanResult) _
      Implements IPlayoutManager.SplitsSplitBreakNotification

      If Not Me.IsAuthenticated() Then
        Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
      End If

      If My.Application?.MyriadDatabase Is Nothing Then
        Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)
      End If

      Dim activeStation As ActiveStationInfo = Me.GetSelectedStation()
      If activeStation Is Nothing Then
        Return New BooleanResult(False, DatabaseResources.StationNotOpenText)
      End If

      ' Same guard as the group notification: a missing or non-SplitManager manager ends in the
      ' "not configured" result.
      Dim stationSplitManager As SplitManager = TryCast(activeStation.SplitManager, SplitManager)
      If TypeOf stationSplitManager Is SplitManager Then
        Dim remoteSlave = stationSplitManager.GetRemoteSlaveByContextId(Me.Context.ConnectionId)

        ' Break notifications go to the matching slave's break handler; a missing slave is skipped
        ' and success is still returned.
        remoteSlave?.HandleSplitBreakNotification(e)

        Return New BooleanResult(True)
      End If

      Await Task.CompletedTask
      Return New BooleanResult(False, PlayoutStringResources.NotConfiguredWithSplitManagerText)
    End Function

    Public Async Function SplitsPerformSplitGroupAction(ByVal e As SplitGroupActionEventArgs) As Task(Of BooleanResult) _
      Implements IPlayoutManager.SplitsPerformSplitGroupAction

      ' The null-conditional keeps entry logging working when e is Nothing, which is rejected just
      ' below.
      Debug.EnterMethod($"{e?.ToString()}")

      If e Is Nothing Then
        Debug.ExitMethod("No params")
        Return New BooleanResult(False)
      End If

      If Not Me.IsAuthenticated() Then
        Debug.ExitMethod(GeneralResources.NotAuthenticatedText)
        Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
      End If

      If My.Application?.MyriadDatabase Is Nothing Then
        Debug.ExitMethod("No DB open")
        Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)
      End If

      Dim activeStation As ActiveStationInfo = Me.GetSelectedStation()
      If activeStation Is Nothing Then
        Debug.ExitMethod(DatabaseResources.StationNotOpenText)
        Return New BooleanResult(False, DatabaseResources.StationNotOpenText)
      End If

      ' Unlike the notification methods, this accepts any ISplitManager implementation, because
      ' the actions only use interface members.
      Dim stationSplitManager As ISplitManager = activeStation.SplitManager
      If stationSplitManager Is Nothing Then
        Debug.ExitMethod("No SplitManager")
        Return New BooleanResult(False, PlayoutStringResources.NoSplitmanagerObjectAvailableText)
      End If

      ' Only the concrete SplitManager can say who controls the connection, so other
      ' implementations skip this check.
      If TypeOf stationSplitManager Is SplitManager Then
        If Not CType(stationSplitManager, SplitManager).IsConnectionController(Me.Context.ConnectionId) Then
          Debug.ExitMethod("Not the Connection Controller")
          Return New BooleanResult(False, PlayoutStringResources.NotConnectionControllerText)
        End If
      End If

      Try
        Dim result As BooleanResult

        ' Each known action awaits the manager and wraps its Boolean. For example, a Dump the
        ' manager refuses gives BooleanResult(False) with no FailMessage. DumpAll uses none of e's
        ' group details.
        Select Case e.ActionType
          Case SplitGroupActionEventArgs.ActionTypeEnum.Play
            Dim r As Boolean = Await stationSplitManager.PlaySplitGroupAsync(e)
            result = New BooleanResult(r)
          Case SplitGroupActionEventArgs.ActionTypeEnum.Dump
            Dim r As Boolean = Await stationSplitManager.DumpSplitGroupAsync(e)
            result = New BooleanResult(r)
          Case SplitGroupActionEventArgs.ActionTypeEnum.DumpAll
            Dim r As Boolean = Await stationSplitManager.DumpAllSplitGroupsAsync()
            result = New BooleanResult(r)
          Case SplitGroupActionEventArgs.ActionTypeEnum.Cue
            Dim r As Boolean = Await stationSplitManager.CueSplitGroupAsync(e)
            result = New BooleanResult(r)
          Case Else
            ' An unrecognised action type fails with a message and never reaches the split
            ' manager.
            result = New BooleanResult(False) With {.FailMessage = PlayoutStringResources.InvalidActiontypeText}
        End Select

        Debug.ExitMethod($"Result: {result?.ToString}")

        Return result
      Catch ex As Exception
        ' The error is logged, and the message it returns becomes the FailMessage beside the
        ' exception, so callers see the same text as the log.
        Dim message As String = Debug.ReportError("processing SplitGroupAction", ex)
        Debug.ExitMethod("Failed")
        Return New BooleanResult(ex) With {.FailMessage = message}
      End Try
    End Function

  End Class

End Namespace
