' Stand-in for the maker's GaldeLio.MyriadRemote6.Core and GaldeLio.MyriadPlayoutCore6 libraries (not
' served by any registry): the hub contract members part 005's ConnectionSr-Credentials.StationCredentialsLogHoursAndTestTask implements
' (a station's credentials, a station log's display items by hours), with the signatures it implements
' them with, and the hours-read parameters it takes. Declarations and plain data.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Credentials

Namespace GaldeLio.MyriadPlayoutCore6

    Partial Public Interface ICredentialsSr
        Function ReadStationCredentials(stationId As Integer, credentialType As CredentialTypeEnum, includeSecrets As Boolean) As Threading.Tasks.Task(Of ObjectResult(Of List(Of CredentialInfo)))
    End Interface

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Connections.RES

    Partial Public Interface ILogSr

        Function ReadLogDisplayItemsForHoursWithParams(stationId As Integer, params As ILogSr.ReadLogDisplayItemsForHoursParams) As Threading.Tasks.Task(Of ObjectResult(Of List(Of LogItem)))

        Partial Class ReadLogDisplayItemsForHoursParams
            ''' <summary>The station (below 0: the caller's).</summary>
            Public Property StationId As Integer = -1
            ''' <summary>The first and last hours, as sequence bases.</summary>
            Public Property StartSequenceBase As Long
            Public Property EndSequenceBase As Long
            ''' <summary>Whether hours with no items are given their start items.</summary>
            Public Property PopulateMissingSequences As Boolean
            ''' <summary>Which information the items are read with.</summary>
            Public Property Info As ReadDisplayItemsInfoEnum
        End Class

    End Interface

End Namespace
