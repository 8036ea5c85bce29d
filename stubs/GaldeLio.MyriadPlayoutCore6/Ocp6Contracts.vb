' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (not served by any registry): the
' contract between the playout and the now-playing outputs daemon's SignalR hub (part 003 serves it,
' part 001 calls it). Plain declarations.
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.NowPlaying
Imports GaldeLio.MyriadCore6.Ocp.Station
Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadPlayoutCore6.Connections.Ocp

    Public Enum SendSocialMessageSourceEnum
        Unknown
        Playout
        Remote
    End Enum

    ''' <summary>What the hub calls on the playout.</summary>
    Public Interface IOcp6Callback
        Sub StatusChanged(stationReference As String, newStatus As OcpStationOutputsStatusEnum)
        Sub NewLogEvents(stationReference As String, events As List(Of AppLogItemStruct))
    End Interface

    ''' <summary>What the playout calls on the hub.</summary>
    Public Interface IOcp6Manager

        Class RegisterForCallbacksResult
            Public Enum RegisterResultEnum
                OK
                Failed
                FatalError
                StationNotHere
                ''' <summary>The hub's OK, as the playout reads an accepted registration.</summary>
                Registered = OK
            End Enum
            Public Property Result As RegisterResultEnum
            Public Property Message As String = ""
            Public Property CurrentStatus As OcpStationOutputsStatusEnum
            Public Sub New()
            End Sub
            Public Sub New(result As RegisterResultEnum, Optional message As String = "")
                Me.Result = result
                Me.Message = message
            End Sub
        End Class

        Function SetNowPlaying(stationReference As String, items As List(Of LogItem)) As BooleanResult
        Function SetCurrentShowInformation(stationReference As String, info As ShowInformation) As BooleanResult
        Function SetCurrentUser(stationReference As String, user As MyriadUser) As BooleanResult
        Function SendSocialMessage(stationReference As String, destinations As String, message As String, source As SendSocialMessageSourceEnum) As BooleanResult
        Function SetControllerInformation(stationReference As String, controllerInformation As LocationInfo) As BooleanResult
        Function SetAllInformation(stationReference As String, currentUser As MyriadUser, info As ShowInformation, nowPlayingItems As List(Of LogItem)) As BooleanResult
        Function RegisterForOcpStationCallbacks(stationReference As String) As Task(Of RegisterForCallbacksResult)

    End Interface

End Namespace
