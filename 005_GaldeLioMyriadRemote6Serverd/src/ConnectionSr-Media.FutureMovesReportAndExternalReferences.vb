Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.FutureMoves
Imports GaldeLio.MyriadDatabaseCore6.Reports
Imports GaldeLio.MyriadDatabaseCore6.Reports.Media
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.News

Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)
    Implements IVoiceTracksSr, ICredentialsSr, IDatabaseSr, IFavouritesSr, News.INewsSr, MyriadNewsDatabaseCore6.INewsSr6, IOcpSr,
        IPlayHistorySr, IPlayoutManager, IReportsSr, IAnalysisSr, ISessionSr, IStationSr,
        MyriadTasks.ITasksSr, IConnectionSr, MyriadPlayoutCore6.Connections.RES.IDirectorySr, IImporterGroupsSr, MyriadPlayoutCore6.Connections.RES.ILogSr, MyriadPlayoutCore6.Connections.RES.IMediaSr, MyriadPlayoutCore6.Connections.RES.IScheduleSr, ISecuritySr


    ''' <summary>
    ''' Both the login check and the Nothing-or-negative station fallback run before the database is
    ''' queried.
    ''' </summary>
    Public Async Function ReadPendingStationMediaItemFutureMoves(attributeStationId As Integer?) As Task(Of ObjectResult(Of List(Of MediaItemFutureMove))) Implements MyriadPlayoutCore6.Connections.RES.IMediaSr.ReadPendingStationMediaItemFutureMoves
        _DebugEnterMethod
        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            remoteConnection.UpdateMessageReceivedDate()

            ' The "?." chain treats no user, no permissions or no Log permissions alike as not
            ' logged in. Each returns the general not-logged-in text with no exception.
            If remoteConnection.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                Dim message = "Not logged in"

                _DebugAppend(message,, DebugIndent.UnIndentLine)

                Return New ObjectResult(Of List(Of MediaItemFutureMove)) With {.FailMessage = Localisation.My.Resources.GeneralResources.NotLoggedInText}
            End If

            ' Nothing becomes the connection's StationId, and so does -1, but 0 is kept because it
            ' is not negative. OrElse stops before the comparison when there is no value.
            If Not attributeStationId.HasValue OrElse attributeStationId < 0 Then

                attributeStationId = remoteConnection.StationId

            End If

            ' Value is read only after the fallback, so it is either the caller's non-negative id
            ' or the connection's station id.
            Dim result = Await remoteConnection.MyriadDatabase.Media.ReadPendingStationMediaItemFutureMovesAsync(attributeStationId.Value)

            Return result

        Catch ex As Exception

            ' Only the exception goes back in the result. The text ReportError returns is
            ' discarded here, unlike in RunMediaFutureMovesReport.
            ReportError(, "couldn't find connection", ex)

            Return New ObjectResult(Of List(Of MediaItemFutureMove))(ex)
        Finally
            _DebugExitMethod
        End Try
    End Function

    ''' <summary>
    ''' The report is given this connection's database and the caller's params. It fills a fresh
    ''' list, which is returned only if the report reports success.
    ''' </summary>
    Public Async Function RunMediaFutureMovesReport(params As MediaFutureMovesReport.MediaFutureMovesReportParams) As Task(Of ObjectResult(Of List(Of Reports.ReportItem))) Implements MyriadPlayoutCore6.Connections.RES.IMediaSr.RunMediaFutureMovesReport
        _DebugEnterMethod
        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            remoteConnection.UpdateMessageReceivedDate()

            If remoteConnection.MyriadUser Is Nothing Then
                Return New ObjectResult(Of List(Of Reports.ReportItem))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.UserNotLoggedInText)
            End If

            Dim report = New MediaFutureMovesReport() With {
                .MyriadDatabase = remoteConnection.MyriadDatabase,
                .Params = params
            }

            report.SilentMode = True

            Dim list = New List(Of Reports.ReportItem)()

            ' The report adds rows to list. On a False result those rows are dropped and only a
            ' fixed failure message is returned.
            Dim result = Await report.CreateReportWorkAsync(list)

            If Not result Then
                Return New ObjectResult(Of List(Of Reports.ReportItem))(Nothing, "couldn't create the report")
            End If

            Return New ObjectResult(Of List(Of Reports.ReportItem))(list)

        Catch ex As Exception

            ' Here the ReportError text is kept as the fail message next to the exception.
            Dim message = ReportError(, "couldn't find connection", ex)

            Return New ObjectResult(Of List(Of Reports.ReportItem))(message, ex)
        Finally
            _DebugExitMethod
        End Try
    End Function

    Public Async Function ReadMediaIdsByExternalReferenceAsync(externalReference As String, ignoreMediaId As Integer?) As Task(Of ObjectResult(Of List(Of Integer))) Implements MyriadPlayoutCore6.Connections.RES.IMediaSr.ReadMediaIdsByExternalReferenceAsync
        _DebugEnterMethod($"externalReference: {externalReference}, ignoreMediaId: {ignoreMediaId} ")

        ' This check runs before the Try, so a blank reference never looks up the connection or
        ' updates its received date. The early return calls _DebugExitMethod itself because the
        ' Finally does not cover it.
        If String.IsNullOrWhiteSpace(externalReference) Then

            _DebugExitMethod("no externalReference")

            Return New ObjectResult(Of List(Of Integer))

        End If

        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            remoteConnection.UpdateMessageReceivedDate()

            ' The lookup goes to ServiceInstance rather than MyriadDatabase, and no login check
            ' runs first.
            Dim result = Await remoteConnection.ServiceInstance.ReadMediaIdsByExternalReferenceAsync(externalReference, ignoreMediaId)

            ' A Nothing result is logged as "nothing" and still wrapped and returned, so callers
            ' can receive a result whose list is Nothing.
            _Debug($"Result: {If(result Is Nothing, "nothing", result.Count)}")

            Return New ObjectResult(Of List(Of Integer))(result)

        Catch ex As Exception

            ReportError(, "couldn't find connection", ex)

            Return New ObjectResult(Of List(Of Integer))(ex)
        Finally
            _DebugExitMethod
        End Try
    End Function

    Public Async Function SetMediaItemExternalReferenceAsync(mediaId As Integer, externalReference As String) As Task(Of BooleanResult) Implements MyriadPlayoutCore6.Connections.RES.IMediaSr.SetMediaItemExternalReferenceAsync
        _DebugEnterMethod
        ' A zero or negative mediaId returns Nothing before the Try. The caller receives no
        ' BooleanResult object at all.
        If mediaId <= 0 Then
            _DebugExitMethod("no mediaId")
            Return Nothing
        End If

        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            remoteConnection.UpdateMessageReceivedDate()

            If remoteConnection.MyriadUser Is Nothing Then
                _DebugAppend("Not logged in",, DebugIndent.UnIndentLine)

                ' A missing user yields False with no fail message, which looks the same as a
                ' False returned by the service.
                Return New BooleanResult(False)
            End If

            Dim result = Await remoteConnection.ServiceInstance.SetMediaItemExternalReferenceAsync(mediaId, externalReference)

            _Debug($"Result: {result}")

            ' The service's Boolean is wrapped as a successful result. False here means the
            ' service declined, not that an exception occurred.
            Return New BooleanResult(result)

        Catch ex As Exception

            ReportError(, "couldn't find connection", ex)

            ' Exceptions from the lookup or the service come back as False with the exception
            ' attached.
            Return New BooleanResult(False, ex)
        Finally
            _DebugExitMethod
        End Try
    End Function
End Class
