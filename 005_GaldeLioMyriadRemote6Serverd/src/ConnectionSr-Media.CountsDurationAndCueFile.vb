Imports System.ServiceModel
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Contracts
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Contracts
Imports GaldeLio.MyriadDatabaseCore6.News.Characters
Imports GaldeLio.MyriadDatabaseCore6.News.Items
Imports GaldeLio.MyriadDatabaseCore6.News.Templates
Imports GaldeLio.MyriadDatabaseCore6.Schedule.Storage
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6.Contracts
Imports GaldeLio.MyriadNewsDatabaseCore6.PublishingPoints
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadRemote6.Core

Partial Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)

#Region "IMediaSr Implementation"

    ''' <summary>
    ''' Hands the station id straight to schedule storage. Unlike the duration and cue-file methods
    ''' in this file, it does not check for a logged-in user and writes no enter or exit debug
    ''' lines.
    ''' </summary>
    Public Async Function ReadStationsItemAllAttributesCounts(stationId As Integer) As Task(Of ObjectResult(Of List(Of ItemCountByAttributeStructure))) Implements MyriadPlayoutCore6.Connections.RES.IMediaSr.ReadStationsItemAllAttributesCounts
        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            ' The connection is marked as active before the database call, so a request whose
            ' query later fails still updates the received date.
            connection.UpdateMessageReceivedDate()

            Return Await connection.MyriadDatabase.ScheduleStorage.ReadStationsItemAllAttributesCountsAsync(stationId)
        Catch ex As Exception
            ' ReportError's returned text becomes the result's FailMessage alongside the
            ' exception. A failed session lookup and a failed query both report the same message.
            Dim failMessage = ___BRDebug.ReportError(, "couldn't find connection", ex)
            Return New ObjectResult(Of List(Of ItemCountByAttributeStructure))(failMessage, ex)
        End Try
    End Function

    Public Async Function ReadStationsItemCountsByAttribute(stationId As Integer, params As ReadStationsItemCountsByAttributesParams) As Task(Of ObjectResult(Of List(Of ItemCountByAttributeStructure))) Implements MyriadPlayoutCore6.Connections.RES.IMediaSr.ReadStationsItemCountsByAttribute
        ' Awaiting an already completed task returns at once. The asynchronous work that matters
        ' is the awaited storage call inside the Try.
        Await Task.CompletedTask

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            ' The caller's params object is passed on unchanged, and the storage call's result is
            ' returned as it stands.
            Return Await connection.MyriadDatabase.ScheduleStorage.ReadStationsItemCountsByAttributeAsync(stationId, params)
        Catch ex As Exception
            Dim failMessage = ___BRDebug.ReportError(, "couldn't find connection", ex)
            Return New ObjectResult(Of List(Of ItemCountByAttributeStructure))(failMessage, ex)
        End Try
    End Function

    Public Async Function ReadMediaTotalDuration(includeRecycledMedia As Boolean) As Task(Of TimeSpanResult) Implements MyriadPlayoutCore6.Connections.RES.IMediaSr.ReadMediaTotalDuration
        Await Task.CompletedTask

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            Dim connection1 = connection
            ' A missing user gives TimeSpan.Zero with a message. An empty library can also give
            ' zero, so callers must read the fail message, not the duration.
            If connection1.MyriadUser Is Nothing Then Return New TimeSpanResult(TimeSpan.Zero, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.UserNotLoggedInText)

            Return Await connection1.MyriadDatabase.Media.ReadTotalMediaDurationAsync(includeRecycledMedia)
        Catch ex As Exception
            Dim failMessage = ___BRDebug.ReportError(, "couldn't find connection", ex)
            ' The exception goes in through the constructor, and the ReportError text is added
            ' afterwards through the FailMessage property.
            Return New TimeSpanResult(ex) With {.FailMessage = failMessage}
        End Try
    End Function

    Public Async Function ParseCueFileContents(params As ParseCueFileParams) As Task(Of ObjectResult(Of List(Of MediaNowPlayingItem))) Implements MyriadPlayoutCore6.Connections.RES.IMediaSr.ParseCueFileContents
        Await Task.CompletedTask

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            Dim connection1 = connection
            If connection1.MyriadUser Is Nothing Then Return New ObjectResult(Of List(Of MediaNowPlayingItem))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.UserNotLoggedInText)
            ' With "?.", a Nothing params counts the same as blank contents. Because this check
            ' comes after the login check, a logged-out caller gets the login message even when
            ' the contents are empty.
            If String.IsNullOrWhiteSpace(params?.FileContents) Then Return New ObjectResult(Of List(Of MediaNowPlayingItem))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoCueFileContentsSpecifiedText)

            ' The cue text is parsed by CueFileReader, not the database, and the reader's result
            ' is returned unchanged.
            Return Await CueFileReader.ReadFromStringAsync(params.FileContents)
        Catch ex As Exception
            Dim failMessage = ___BRDebug.ReportError(, "couldn't find connection", ex)
            Return New ObjectResult(Of List(Of MediaNowPlayingItem))(ex) With {.FailMessage = failMessage}
        End Try
    End Function

#End Region
End Class
