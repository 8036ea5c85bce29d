' Exposes artist maintenance on the hub: deleting unused artists, merging artists, title-casing
' artist names and listing an artist's media items. Each method finds the caller's remote
' connection from the hub's connection id and then works through that connection's database. Three
' methods simply await the matching asynchronous media call. Title-casing reads names with its own
' SQL command and renames through the media layer. Any exception is reported and turned into a
' failed result, never rethrown to the client.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadRemote6.Core.ConnectionEngineSr

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IDirectorySr, ILogSr, IMediaSr, IScheduleSr, IImporterGroupsSr, IConnectionSr, IFavouritesSr, IPlayHistorySr, IReportsSr,
        IAnalysisSr, ISessionSr, INewsSr6, INewsSr, ISecuritySr, IStationSr, ITasksSr, ICredentialsSr, IDatabaseSr, IPlayoutManager, IVoiceTracksSr,
        IOcpSr


    Public Async Function DeleteAllUnusedArtists() As Task(Of IntegerResult) Implements IMediaSr.DeleteAllUnusedArtists
        Try
            ' The True argument is passed to the session lookup; any exception from it is reported
            ' under the same "couldn't find connection" message.
            Return Await RemoteConnectionManager _
        .GetFromSessionId(Context.ConnectionId, True) _
        .MyriadDatabase _
        .Media _
        .DeleteAllUnusedArtistsAsync
        Catch ex As Exception
            _BRDebug.ReportError("couldn't find connection", ex)
            ' A failure is returned as a zero count that carries the exception.
            Return New IntegerResult(0, ex)
        End Try

    End Function

    Public Async Function MergeArtists(artistIds As List(Of ArtistInfo), destinationArtistInfo As ArtistInfo) As Task(Of IntegerResult) Implements IMediaSr.MergeArtists

        Try
            ' The list of artists and the destination artist go to the media layer unchanged, so
            ' merge rules live there.
            Return Await RemoteConnectionManager _
        .GetFromSessionId(Context.ConnectionId, True) _
        .MyriadDatabase _
        .Media _
        .MergeArtistsAsync(artistIds, destinationArtistInfo)
        Catch ex As Exception
            _BRDebug.ReportError("couldn't find connection", ex)
            Return New IntegerResult(0, ex)
        End Try

    End Function

    Public Async Function TitleCaseArtists(artistIds As List(Of Integer)) As Task(Of IntegerResult) Implements IMediaSr.TitleCaseArtists
        Try

            ' The connection is resolved once because the loop below uses its database for every
            ' rename.
            Dim rc = RemoteConnectionManager _
               .GetFromSessionId(Context.ConnectionId, True)

            Dim ArtistName As Object
            Using _DBConnection = Await rc _
                .MyriadDatabase _
                .GetNewDbConnectionAsync(False),
        ReadTitle As New SqlClient.SqlCommand("SELECT ArtistName from Artists WHERE ArtistId=@ArtistId ",
                                              _DBConnection)
                ' The parameter is added once with a placeholder, and each iteration only replaces
                ' its value so the same command is reused.
                ReadTitle.Parameters.AddWithValue("@ArtistId", 0)
                ' Casing follows the current thread's culture.
                Dim TextInfo = System.Threading.Thread.CurrentThread.CurrentCulture.TextInfo
                Dim ArtistId As Integer
                Dim TitleCased As String
                Dim count As Integer = 0
                For Each ArtistId In artistIds
                    ReadTitle.Parameters("@artistId").Value = ArtistId
                    ' A missing row gives Nothing, which compares as empty below, so that id is
                    ' skipped.
                    ArtistName = Await ReadTitle.ExecuteScalarAsync
                    If ArtistName > "" Then
                        ' Lowercasing first is needed because ToTitleCase leaves all-capitals
                        ' words untouched: "THE BEATLES" becomes "the beatles", then "The
                        ' Beatles".
                        TitleCased = TextInfo.ToTitleCase(TextInfo.ToLower(ArtistName))
                        ' Names already in title case are not rewritten and are not counted.
                        If TitleCased <> ArtistName Then
                            Dim q = Await rc.MyriadDatabase.Media.RenameArtistAsync(New ArtistInfo(ArtistId, TitleCased))
                            If IsSuccess(q) Then
                                count += 1
                            ElseIf q?.FailOrExceptionMessage() > "" Then
                                Return New IntegerResult(q)
                            End If

                        End If
                    End If
                Next
                ' The count holds only successful renames, so it can be lower than the number of
                ' ids given.
                Return New IntegerResult(count)
            End Using
        Catch ex As Exception

            _BRDebug.ReportError("couldn't find connection", ex)
            Return New IntegerResult(0, ex)
        End Try

    End Function

    Public Async Function ReadItemsByArtist(artistId As Integer) As Task(Of ObjectResult(Of MediaItems)) Implements IMediaSr.ReadItemsByArtist
        Try
            Return Await RemoteConnectionManager _
        .GetFromSessionId(Context.ConnectionId, True) _
        .MyriadDatabase _
        .Media _
        .ReadItemsByArtistAsync(artistId)
        Catch ex As Exception

            _BRDebug.ReportError("couldn't find connection", ex)
            ' Errors come back as a result holding the exception and no items.
            Return New ObjectResult(Of MediaItems)(ex)
        End Try

    End Function

End Class
