' Stand-in for the maker's GaldeLio.MyriadRemote6.Core library (not served by any registry): what a
' session of the remote edit server reports about itself (part 005's RemoteConnection fills it; the
' Session/GetSessions call and part 007 list it). Plain data.
Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Class SessionInformation
        Public Property SessionId As String
        Public Property Username As String
        Public Property UserFullname As String
        Public Property StationId As Integer
        Public Property StationName As String
        Public Property ClientApplicationType As ClientApplicationTypeEnum
        Public Property ClientSoftware As String
        Public Property ClientSoftwareVersionString As String
        Public Property ClientUserAgent As String
        Public Property ConnectDateTimeUtc As Date
        Public Property ConnectionType As ConnectionTypeEnum
        Public Property LastMessageReceivedDateTimeUtc As Date
        Public Property LastSuccessfulImportDateUtc As Date
        Public Property LastSuccessfulImportMediaId As Integer
        Public Property MyriadDatabaseName As String
        Public Property MyriadNewsDatabaseName As String
        Public Property PlayoutRemoteAddress As String
        ''' <summary>The state of the session's playout link (Nothing when it has none).</summary>
        Public Property PlayoutRemoteConnectionStatus As GaldeLio.MyriadCore6.Connections.Responses.ConnectionStateEnum?
        Public Property PlayoutRemoteLocationId As Integer
        Public Property PlayoutRemoteLocationInfo As GaldeLio.MyriadDatabaseCore6.LocationInfo
        Public Property RemoteLocation As String
        Public Property RemoteLocationNotes As String

        ''' <summary>Drops the session id, which lets whoever holds it act as the session.</summary>
        Public Sub RemoveSensitiveInformation()
            SessionId = Nothing
        End Sub
    End Class

End Namespace
