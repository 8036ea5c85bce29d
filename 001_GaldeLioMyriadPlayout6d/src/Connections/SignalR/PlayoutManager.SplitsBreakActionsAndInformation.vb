' Implements the SignalR hub calls on PlayoutManager that let clients work with split breaks: they
' can run a break action, report a remote player's status, and read split group information or
' break lengths. Every method checks its preconditions in the same order: authentication, an open
' database, a selected station, and then that station's split manager. A failed check returns a
' result object that carries a resource message instead of throwing. Requests go from the client's
' arguments to the station's split manager, and its answer comes back wrapped in a result type.
Imports System.Runtime.CompilerServices
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.Settings
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.PlayoutPanels
Imports GaldeLio.MyriadPlayoutCore6.Rundowns
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.Services
Imports GaldeLio.MyriadPlayoutCore6.Tickers
Imports GaldeLio.MyriadCore6.Splits
Imports GaldeLio.MyriadPlayoutCore6.PlayoutConfigurations
Imports GaldeLio.MyriadPlayout6d.My.Resources

Namespace Connections.SignalR
Partial Public Class PlayoutManager
    Inherits EngineManagerBase(Of IPlayoutManagerCallback)
    Implements IPlayoutManager

    ''' <summary>
    ''' Sends one client-requested break action to the selected station's split manager and wraps
    ''' the manager's boolean outcome. A null argument returns False with no message.
    ''' </summary>
    Public Async Function SplitsPerformSplitBreakAction(e As SplitBreakActionEventArgs) As Task(Of BooleanResult) Implements IPlayoutManager.SplitsPerformSplitBreakAction

        If e Is Nothing Then
            Return New BooleanResult(False)
        End If

        If Not IsAuthenticated() Then
            Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
        End If

        If My.Application?.MyriadDatabase Is Nothing Then Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)

        Dim s As ActiveStationInfo = GetSelectedStation()

        If s Is Nothing Then Return New BooleanResult(False, DatabaseResources.StationNotOpenText)

        Dim sm As ISplitManager = s.SplitManager

        If sm Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.NoSplitmanagerObjectAvailableText)
        ' This check applies only to a concrete SplitManager: the calling connection must be its
        ' controller. Other ISplitManager implementations skip the check. A rejected caller gets
        ' the same message as when no manager exists.
        If (TypeOf sm Is SplitManager) AndAlso (Not DirectCast(sm, SplitManager).IsConnectionController(Context.ConnectionId)) Then Return New BooleanResult(False, PlayoutStringResources.NoSplitmanagerObjectAvailableText)

        ' BreakDateUtc and Reference are passed through for the three single-break actions.
        ' DumpAllSplitBreaks uses neither.
        Select Case e.ActionType
            Case SplitActionEventArgsBase.ActionTypeEnum.PlaySplitBreak
                Return New BooleanResult(Await sm.PlaySplitBreakAsync(e.BreakDateUtc, e.Reference))
            Case SplitActionEventArgsBase.ActionTypeEnum.DumpSplitBreak
                Return New BooleanResult(Await sm.DumpSplitBreakAsync(e.BreakDateUtc, e.Reference))
            Case SplitActionEventArgsBase.ActionTypeEnum.CueSplitBreak
                Return New BooleanResult(Await sm.CueSplitBreakAsync(e.BreakDateUtc, e.Reference))
            Case SplitActionEventArgsBase.ActionTypeEnum.DumpAllSplitBreaks
                Return New BooleanResult(Await sm.DumpAllSplitBreaksAsync())
        End Select

        ' Any ActionType not matched above ends here, with False and an invalid-action message.
        Return New BooleanResult(False) With {.FailMessage = PlayoutStringResources.InvalidActiontypeText}

    End Function

    ''' <summary>
    ''' Takes a status report from a remote split player. The player is found by the caller's
    ''' SignalR connection ID, so a connection not registered as a remote player gets a plain False.
    ''' </summary>
    Public Async Function SplitsSetSplitStatus(e As SplitStatus) As Task(Of BooleanResult) Implements IPlayoutManager.SplitsSetSplitStatus
        If e Is Nothing Then Return New BooleanResult(False)

        If Not IsAuthenticated() Then
            Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
        End If

        If My.Application?.MyriadDatabase Is Nothing Then Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)

        Dim s As ActiveStationInfo = GetSelectedStation()

        If s Is Nothing Then Return New BooleanResult(False, DatabaseResources.StationNotOpenText)

        ' TryCast turns an incompatible manager into the same "no split manager" failure instead
        ' of raising a cast error.
        Dim sm As SplitManager = TryCast(s.SplitManager, SplitManager)

        If sm Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.NoSplitmanagerObjectAvailableText)

        Dim sp As SplitManager = sm

        Dim scp As RemoteSplitPlayer = sp.GetRemoteSlaveByContextId(Context.ConnectionId)

        If scp IsNot Nothing Then
            ' The status is stored on the player before UpdateSplitStatus runs, so the
            ' recalculation sees the new value.
            scp.RemoteStatus = e

            sp.UpdateSplitStatus()
            Return BooleanResult.TrueResult()
        End If

        sp = Nothing

        ' Gives the method an await on this path.
        Await Task.CompletedTask

        Return BooleanResult.FalseResult()

    End Function

    ''' <summary>
    ''' Returns the split manager's group ranges and group details together. Unlike the action call,
    ''' it has no controller check, so any authenticated connection can read them.
    ''' </summary>
    Public Async Function ReadSplitGroupInformation() As Task(Of IPlayoutManager.ReadSplitGroupInformationResult) Implements IPlayoutManager.ReadSplitGroupInformation
        If Not IsAuthenticated() Then
            Return New IPlayoutManager.ReadSplitGroupInformationResult(GeneralResources.NotAuthenticatedText)
        End If

        If My.Application?.MyriadDatabase Is Nothing Then Return New IPlayoutManager.ReadSplitGroupInformationResult(DatabaseResources.NoDatabaseOpenText)

        Dim s As ActiveStationInfo = GetSelectedStation()

        If s Is Nothing Then Return New IPlayoutManager.ReadSplitGroupInformationResult(DatabaseResources.StationNotOpenText)

        ' Requires the concrete SplitManager and reports a distinct incompatibility message,
        ' because the group readers used below are called on that type.
        If Not (TypeOf s.SplitManager Is SplitManager) Then Return New IPlayoutManager.ReadSplitGroupInformationResult(PlayoutStringResources.NotConnectedToCompatibleSplitManagerText)

        Dim sm As SplitManager = DirectCast(s.SplitManager, SplitManager)

        If sm Is Nothing Then
            Await Task.CompletedTask
            Return New IPlayoutManager.ReadSplitGroupInformationResult(PlayoutStringResources.NoSplitmanagerObjectAvailableText)
        End If

        ' Both collections are read synchronously from the manager in a single step.
        Return New IPlayoutManager.ReadSplitGroupInformationResult With {.GroupRanges = sm.GetSplitGroupRanges, .Groups = sm.GetSplitGroupsInformation}

    End Function

    ''' <summary>
    ''' Looks up break lengths for the requested dates. The date list is handed to the manager
    ''' unchanged, so a null or empty list is handled however ReadSplitBreakLengthsAsync handles it.
    ''' </summary>
    Public Async Function ReadSplitBreakLengths(breakDates As List(Of Date)) As Task(Of IPlayoutManager.ReadSplitBreakLengthsResult) Implements IPlayoutManager.ReadSplitBreakLengths
        If Not IsAuthenticated() Then
            Return New IPlayoutManager.ReadSplitBreakLengthsResult(GeneralResources.NotAuthenticatedText)
        End If

        If My.Application?.MyriadDatabase Is Nothing Then Return New IPlayoutManager.ReadSplitBreakLengthsResult(DatabaseResources.NoDatabaseOpenText)

        Dim s As ActiveStationInfo = GetSelectedStation()

        If s Is Nothing Then Return New IPlayoutManager.ReadSplitBreakLengthsResult(DatabaseResources.StationNotOpenText)

        If Not (TypeOf s.SplitManager Is SplitManager) Then Return New IPlayoutManager.ReadSplitBreakLengthsResult(PlayoutStringResources.NotConnectedToCompatibleSplitManagerText)

        Dim sm As SplitManager = DirectCast(s.SplitManager, SplitManager)

        If sm Is Nothing Then Return New IPlayoutManager.ReadSplitBreakLengthsResult(PlayoutStringResources.NoSplitmanagerObjectAvailableText)

        ' The returned SplitBreak list becomes the result's Breaks as is, with no filtering or
        ' reordering.
        Dim l As List(Of SplitBreak) = Await sm.ReadSplitBreakLengthsAsync(breakDates)

        Return New IPlayoutManager.ReadSplitBreakLengthsResult With {.Breaks = l}

    End Function

End Class
End Namespace
