' Relays split-manager requests from a SignalR client of this hub to the playout location that the
' caller's session has opened. Each method finds the caller's RemoteConnection from the SignalR
' connection id and records that a message arrived. It then checks that the session's playout
' client exists and is connected, invokes the playout hub method of the same name, and returns
' that BooleanResult unchanged. If either check fails, it returns a false BooleanResult with a
' localised reason and makes no remote call. An exception at any step is passed to ReportError and
' returned to the caller inside a false result instead of propagating.
Option Strict On
Option Explicit On
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Extensions
Imports GaldeLio.MyriadRemote6.Core.Extensions
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Extensions
Imports GaldeLio.MyriadMediaEngineCore6
Imports System.Web.Http.Description
Imports GaldeLio.DBScheduleExportGRPC
Imports GaldeLio.Multimedia6
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements ISessionSr, IDatabaseSr, IAnalysisSr, IReportsSr, IPlayHistorySr, IFavouritesSr, IVoiceTracksSr, IOcpSr, ISecuritySr, ICredentialsSr, IStationSr
    Implements IPlayoutManager
    Implements IConnectionSr
    Implements MyriadTasks.ITasksSr
    Implements IScheduleSr
    Implements ILogSr
    Implements IDirectorySr
    Implements IMediaSr
    Implements IImporterGroupsSr
    Implements INewsSr, INewsSr6

#Region "Splits Manager"


    ''' <summary>
    ''' Relays a request with no arguments, so the playout hub receives only the method name.
    ''' </summary>
    Public Async Function SplitsUnRegisterAsController() As Task(Of BooleanResult) Implements ISplitManager.SplitsUnRegisterAsController
        Dim session As RemoteConnection
        Try
            ' Context.ConnectionId identifies the calling SignalR client. If the lookup yields no
            ' session, the next line throws a NullReferenceException, which the catch block
            ' reports.
            session = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            ' Stamped before the checks, so the session counts as active even when the request is
            ' then refused.
            session.UpdateMessageReceivedDate()
            ' Checked before IsConnected because reading IsConnected on a missing client would
            ' throw. That exception would reach the catch block and be reported with the generic
            ' connection message instead of this specific one.
            If session.PlayoutRemoteManagerClient Is Nothing Then
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            End If
            If session.PlayoutRemoteManagerClient.IsConnected = False Then
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
            End If
            ' The string must match the method name on the playout hub. Awaiting inside the Try
            ' keeps exceptions from the remote call within this handler.
            Return Await session.PlayoutRemoteManagerClient.HubProxy.Invoke(Of BooleanResult)("SplitsUnRegisterAsController")
        Catch ex As Exception
            ' The same message is reported whether the session lookup, a property read or the
            ' remote call failed.
            ReportError(My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True)
            ' The exception itself travels back to the SignalR caller inside the failed result.
            Return New BooleanResult(False, ex)
        End Try
    End Function

    ''' <summary>
    ''' Same relay as SplitsUnRegisterAsController, but the registration information is sent to the
    ''' playout hub as the single argument of the call.
    ''' </summary>
    Public Async Function SplitsRegisterAsSlave(info As ISplitManager.SplitsRegisterInformation) As Task(Of BooleanResult) Implements ISplitManager.SplitsRegisterAsSlave
        Dim session As RemoteConnection
        Try
            session = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            session.UpdateMessageReceivedDate()
            If session.PlayoutRemoteManagerClient Is Nothing Then
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            End If
            If session.PlayoutRemoteManagerClient.IsConnected = False Then
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
            End If
            ' info is forwarded exactly as received, with no checks on its contents here.
            Return Await session.PlayoutRemoteManagerClient.HubProxy.Invoke(Of BooleanResult)("SplitsRegisterAsSlave", info)
        Catch ex As Exception
            ReportError(My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True)
            Return New BooleanResult(False, ex)
        End Try
    End Function

    ''' <summary>
    ''' Counterpart of SplitsRegisterAsSlave, relayed with no arguments.
    ''' </summary>
    Public Async Function SplitsUnRegisterAsSlave() As Task(Of BooleanResult) Implements ISplitManager.SplitsUnRegisterAsSlave
        Dim session As RemoteConnection
        Try
            session = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            session.UpdateMessageReceivedDate()
            If session.PlayoutRemoteManagerClient Is Nothing Then
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            End If
            If session.PlayoutRemoteManagerClient.IsConnected = False Then
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
            End If
            Return Await session.PlayoutRemoteManagerClient.HubProxy.Invoke(Of BooleanResult)("SplitsUnRegisterAsSlave")
        Catch ex As Exception
            ReportError(My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True)
            Return New BooleanResult(False, ex)
        End Try
    End Function

    ''' <summary>
    ''' Relays a split group notification to the playout location. The caller gets back only the
    ''' remote hub's BooleanResult, not any other reply data.
    ''' </summary>
    Public Async Function SplitsSplitGroupNotification(e As SplitGroupNotificationEventArgs) As Task(Of BooleanResult) Implements ISplitManager.SplitsSplitGroupNotification
        Dim session As RemoteConnection
        Try
            session = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            session.UpdateMessageReceivedDate()
            If session.PlayoutRemoteManagerClient Is Nothing Then
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            End If
            If session.PlayoutRemoteManagerClient.IsConnected = False Then
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
            End If
            ' The event args object is passed as the single invoke argument, so its type must
            ' match what the playout hub method expects.
            Return Await session.PlayoutRemoteManagerClient.HubProxy.Invoke(Of BooleanResult)("SplitsSplitGroupNotification", e)
        Catch ex As Exception
            ReportError(My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True)
            Return New BooleanResult(False, ex)
        End Try
    End Function

    ''' <summary>
    ''' Same relay pattern as SplitsSplitGroupNotification, carrying SplitBreakNotificationEventArgs
    ''' instead.
    ''' </summary>
    Public Async Function SplitsSplitBreakNotification(e As SplitBreakNotificationEventArgs) As Task(Of BooleanResult) Implements ISplitManager.SplitsSplitBreakNotification
        Dim session As RemoteConnection
        Try
            session = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            session.UpdateMessageReceivedDate()
            If session.PlayoutRemoteManagerClient Is Nothing Then
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            End If
            ' A disconnected client is caught by this check before any invoke is attempted, so a
            ' failed remote call reaches the catch block only when the connection drops between
            ' this check and the call.
            If session.PlayoutRemoteManagerClient.IsConnected = False Then
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
            End If
            Return Await session.PlayoutRemoteManagerClient.HubProxy.Invoke(Of BooleanResult)("SplitsSplitBreakNotification", e)
        Catch ex As Exception
            ' As in every method of this region, the failure is reported and converted into a
            ' result rather than rethrown to SignalR.
            ReportError(My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True)
            Return New BooleanResult(False, ex)
        End Try
    End Function

#End Region

End Class
