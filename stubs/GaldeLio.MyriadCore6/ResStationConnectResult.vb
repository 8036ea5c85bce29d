' Stand-in for the maker's GaldeLio.MyriadCore6 library (not served by any registry): why a hub
' client's connection was or was not made, as the playout manager client answers ConnectAsync and
' part 005's hub answers ConnectToPlayout.
Namespace GaldeLio.MyriadCore6.Connections.Responses

    Public Enum ConnectResultEnum
        Connected = 0
        InternalError = 1
        CouldntFindConnection = 2
        NoSecurityInfo = 3
        MissingSecurityInfo = 4
        UserDoesNotHavePermissionToConnectToPlayoutRemote = 5
        NoDatabaseOpened = 6
        NoOpenDatabase = 7
        StationNotOpened = 8
        NoStationOpened = 9
        CannotConnectDueToStationEnablerCodeIssue = 10
        ExpiredEnablerCode = 11
        NoLocationSelected = 12
        CannotConnectDueToLocationIssue = 13
        MissingNetworkConnectionAddress = 14
        NoOnAirController = 15
        ConnectionFailed = 16
        AuthenticationFailed = 17
        StationNotFound = 18
    End Enum

End Namespace
