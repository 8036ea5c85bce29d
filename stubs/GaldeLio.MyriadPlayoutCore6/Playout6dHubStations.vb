' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library, which no registry serves: what part
' 001's hub PlayoutManager asks of a station's automation engine (QAE), its outside connections and
' its local split player. No media engine plays here: a cue fails and a play request is refused;
' what the hub sets as the station's current items and show is kept per station and sent on to the
' station's connections (none of which reaches a peer).
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.NowPlaying
Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadPlayoutCore6

    Partial Public Interface IMyriadConnection
        Function SendCurrentAndNextLogItemsAsync() As Task
        Function SendCurrentShowInfoAsync() As Task(Of Boolean)
        Function SendSocialMessageAsync(destinations As String, message As String, source As Connections.Ocp.SendSocialMessageSourceEnum) As Task(Of Boolean)
    End Interface

    Partial Public Class QaeState
        ''' <summary>How long the item on air has left; nothing plays here.</summary>
        Public Property MainItemTimeRemaining As TimeSpan
    End Class

    Partial Public Class QaeBaseItem
        Public Enum CueResultEnum
            CueFailure = 0
            Cued = 1
            AlreadyCued = 2
        End Enum
        Public Property IsPaused As Boolean
    End Class

    Partial Public Class QnxtAudioEngine

        ''' <summary>Cues the item at the index; without a media engine nothing can be cued.</summary>
        Public Function RequestToCueItemAsync(itemIndex As Integer) As Task(Of QaeBaseItem.CueResultEnum)
            Return Task.FromResult(QaeBaseItem.CueResultEnum.CueFailure)
        End Function

        ''' <summary>Plays the item at the index; without a media engine there is nothing to play, which is a failure.</summary>
        Public Function RequestToPlayItemAsync(itemIndex As Integer, reason As QaeGoReasonEnum) As Task(Of Boolean)
            Return Task.FromResult(False)
        End Function

        ''' <summary>Completes a smart transfer; none is ever started here, so there is none to complete.</summary>
        Public Function CompleteSmartTransferAsync() As Task(Of Boolean)
            Return Task.FromResult(False)
        End Function

        ''' <summary>Sends the station's now-playing and/or show information to its connections.</summary>
        Public Function UpdateNowPlayingInformationAsync(nowPlaying As Boolean, showInformation As Boolean, reason As UpdateReasonEnum) As Task
            Connections.MyriadConnectionBase.SynchroniseStationCurrentInfo(StationId, nowPlaying, showInformation, Nothing)
            Return Task.CompletedTask
        End Function

        ''' <summary>Hands a social message to the station's connections that post them; none posts here.</summary>
        Public Sub SendSocialMessage(reference As String, message As String)
        End Sub

    End Class

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Connections

    Partial Public MustInherit Class MyriadConnectionBase

        ''' <summary>Sets the station's current item and the ones after it.</summary>
        Public Shared Sub SetCurrentLogItems(database As MyriadDatabase, stationId As Integer, currentItem As LogItem, nextItems As List(Of LogItem))
            Dim info = GetStationCurrentInfo(stationId)
            SyncLock info.CurrentOcpLogItemsLock
                info.CurrentOcpLogItems.Clear()
                If currentItem IsNot Nothing Then info.CurrentOcpLogItems.Add(currentItem)
                info.CurrentOcpLogItems.AddItems(nextItems)
            End SyncLock
        End Sub

        ''' <summary>Sets the station's show information.</summary>
        Public Shared Sub SetShowInformation(stationId As Integer, info As ShowInformation)
            GetStationCurrentInfo(stationId).ShowInformation = info
        End Sub

    End Class

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Splits

    Partial Public Class SplitManager

        ''' <summary>Lets go of the split peers' connection; none is connected here.</summary>
        Public Function ReleaseConnectionAsync(reason As OnAirControl.ReleaseReasonEnum) As Task
            Return Task.CompletedTask
        End Function

        ''' <summary>Sends a social message to the split peers; there are none here.</summary>
        Public Function SendSocialMessageAsync(destinations As String, message As String, source As Connections.Ocp.SendSocialMessageSourceEnum) As Task(Of Boolean) Implements IMyriadConnection.SendSocialMessageAsync
            Return Task.FromResult(False)
        End Function

    End Class

    Partial Public Class LocalSplitPlayer

        ''' <summary>The advert break now playing; none (Date.MinValue): no split log is read here.</summary>
        Public Property CurrentAdvertBreakDateTimeUtc As Date

        ''' <summary>The advert breaks of the split log; none is read here.</summary>
        Public Function GetAdvertBreaks() As List(Of MyriadDatabaseCore6.AdvertBreaks.AdvertBreak)
            Return New List(Of MyriadDatabaseCore6.AdvertBreaks.AdvertBreak)
        End Function

    End Class

End Namespace
