' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library, which no registry serves: what part
' 001's hub PlayoutManager asks of a station's split manager: remote split players (hub clients that
' register as slaves), the split controller, split status, split groups and break lengths. The
' manager keeps what the hub registers and reads it back; no split log is read, so it knows no
' groups or breaks, and no split peer is reached.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.NowPlaying
Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadPlayoutCore6

    ''' <summary>A split player tells its master which split break it plays.</summary>
    Partial Public Class SplitBreakNotificationEventArgs
        Public Property BreakDateUtc As Date
        Public Property Reference As Integer
    End Class

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Splits

    Public Module SplitsShared

        ''' <summary>The SignalR group of a station's split manager's players.</summary>
        Public Function GetSplitManagerGroupName(stationId As Integer) As String
            Return $"SplitManager{stationId}"
        End Function

    End Module

    ''' <summary>A split player's state as it reports it.</summary>
    Public Class SplitStatus
        Public Property StationId As Integer
        Public Property IsOnAir As Boolean
        Public Property CurrentGroupId As Integer
        Public Property StatusText As String = ""
    End Class

    ''' <summary>A split break and its length.</summary>
    Public Class SplitBreak
        Public Property BreakDateUtc As Date
        Public Property Reference As Integer
        Public Property Length As TimeSpan
    End Class

    ''' <summary>A split break to play, cue or dump.</summary>
    Public Class SplitBreakActionEventArgs
        Inherits SplitActionEventArgsBase
        Public ReadOnly Property BreakDateUtc As Date
        Public ReadOnly Property Reference As Integer
        Public Sub New(stationId As Integer, actionType As ActionTypeEnum, breakDateUtc As Date, reference As Integer)
            MyBase.New(stationId, actionType, Date.UtcNow)
            _BreakDateUtc = breakDateUtc
            _Reference = reference
        End Sub
    End Class

    ''' <summary>A split player tells its master which split group it plays.</summary>
    Public Class SplitGroupNotificationEventArgs
        Inherits EventArgs
        Public Property GroupId As Integer
        Public Property SubIndex As Integer
    End Class

    Public Class NowPlayingEventArgs
        Inherits EventArgs
        Public Property Items As List(Of LogItem)
    End Class

    Public Class ShowInformationEventArgs
        Inherits EventArgs
        Public Property Information As ShowInformation
    End Class

    Public Class SocialMediaMessageEventArgs
        Inherits EventArgs
        Public Property Reference As String
        Public Property Message As String
    End Class

    Partial Public Interface ISplitManager

        ''' <summary>The hub connection that controls the split manager.</summary>
        Class ControllerInformation
            Public ReadOnly Property RemoteConnectionId As String
            Public ReadOnly Property Information As SplitsRegisterInformation
            Public Sub New(remoteConnectionId As String, information As SplitsRegisterInformation)
                _RemoteConnectionId = remoteConnectionId
                _Information = information
            End Sub
        End Class

        ReadOnly Property SplitStationExternalReference As String

    End Interface

    ''' <summary>
    ''' A split player on another computer, connected to this playout's hub. Actions for it are raised
    ''' as events, which the hub sends to its client.
    ''' </summary>
    Public Class RemoteSplitPlayer

        Public ReadOnly Property RemoteConnectionId As String
        Public ReadOnly Property Information As ISplitManager.SplitsRegisterInformation
        Public ReadOnly Property StationId As Integer
        Public Property RemoteStatus As SplitStatus
        Public Property LastGroupNotification As SplitGroupNotificationEventArgs
        Public Property LastBreakNotification As SplitBreakNotificationEventArgs

        Public Event SendSplitGroupAction(sender As RemoteSplitPlayer, e As SplitGroupActionEventArgs)
        Public Event SendSplitBreakAction(sender As RemoteSplitPlayer, e As SplitBreakActionEventArgs)
        Public Event SendNowPlayingInformation(sender As RemoteSplitPlayer, e As NowPlayingEventArgs)
        Public Event SendCurrentShowInformation(sender As RemoteSplitPlayer, e As ShowInformationEventArgs)
        Public Event SendSocialMessage(sender As RemoteSplitPlayer, e As SocialMediaMessageEventArgs)

        Public Sub New(remoteConnectionId As String, information As ISplitManager.SplitsRegisterInformation, stationId As Integer)
            _RemoteConnectionId = remoteConnectionId
            _Information = information
            _StationId = stationId
            RemoteStatus = information?.CurrentStatus
        End Sub

        Public Sub HandlePlayerSplitGroupNotification(e As SplitGroupNotificationEventArgs)
            LastGroupNotification = e
        End Sub

        Public Sub HandleSplitBreakNotification(e As SplitBreakNotificationEventArgs)
            LastBreakNotification = e
        End Sub

        ''' <summary>Sends the station's show information to the player (through the hub).</summary>
        Public Function SendCurrentShowInfoAsync() As Task
            RaiseEvent SendCurrentShowInformation(Me, New ShowInformationEventArgs With {.Information = Connections.MyriadConnectionBase.GetStationCurrentInfo(StationId).ShowInformation})
            Return Task.CompletedTask
        End Function

        ''' <summary>Sends the station's current and next items to the player (through the hub).</summary>
        Public Function SendCurrentAndNextLogItemsAsync() As Task
            RaiseEvent SendNowPlayingInformation(Me, New NowPlayingEventArgs With {.Items = New List(Of LogItem)})
            Return Task.CompletedTask
        End Function

    End Class

    Partial Public Class SplitManager

        Public ReadOnly Property SplitControllerLockSemaphore As New Threading.SemaphoreSlim(1, 1)
        Public Property SplitController As ISplitManager.ControllerInformation

        Public ReadOnly Property SplitStationExternalReference As String Implements ISplitManager.SplitStationExternalReference
            Get
                Return ExternalReference
            End Get
        End Property

        ''' <summary>The status of the split players as they reported it last.</summary>
        Public ReadOnly Property SplitManagerStatus As New SplitStatus

        Public Function GetRemoteSlaveByContextId(connectionId As String) As RemoteSplitPlayer
            Return Splits.OfType(Of RemoteSplitPlayer).FirstOrDefault(Function(p) p.RemoteConnectionId = connectionId)
        End Function

        Public Sub RemoveSplit(split As Object)
            Splits.Remove(split)
        End Sub

        Public Function IsConnectionController(connectionId As String) As Boolean
            Return SplitController IsNot Nothing AndAlso SplitController.RemoteConnectionId = connectionId
        End Function

        ''' <summary>Takes the split players' reported status as the manager's.</summary>
        Public Sub UpdateSplitStatus()
            Dim players = Splits.OfType(Of RemoteSplitPlayer).Where(Function(p) p.RemoteStatus IsNot Nothing).ToList
            SplitManagerStatus.IsOnAir = players.Any(Function(p) p.RemoteStatus.IsOnAir)
        End Sub

        ''' <summary>The split groups of the split log; none is read here.</summary>
        Public Function GetSplitGroupRanges() As List(Of Integer)
            Return New List(Of Integer)
        End Function

        Public Function GetSplitGroupsInformation() As List(Of SplitGroupNotificationEventArgs)
            Return New List(Of SplitGroupNotificationEventArgs)
        End Function

        ''' <summary>The lengths of the split breaks at the given times; no split log is read here, so none.</summary>
        Public Function ReadSplitBreakLengthsAsync(breakDates As List(Of Date)) As Task(Of List(Of SplitBreak))
            Return Task.FromResult(New List(Of SplitBreak))
        End Function

    End Class

End Namespace
