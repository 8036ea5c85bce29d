' Serves remote clients over SignalR with four operations: subscribing to change notifications for
' a range of media, adding an image attachment to a news story, and reading basic and advanced
' media statistics. Each method first finds the caller's remote connection from the SignalR
' connection id and records that a message arrived, then hands the work to that connection or its
' databases. Any exception, whatever its cause, is caught and returned to the client as a failed
' result carrying the exception instead of being thrown. Method entry is logged, and exit is
' logged in Finally so it is written on every return path.
Imports GaldeLio.Common6
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.MyriadMedia
Imports GaldeLio.MyriadDatabaseCore6.Reports
Imports GaldeLio.MyriadDatabaseCore6.Reports.Media
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.News
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IConnectionSr

    ''' -----------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' request change notifications for the given media range
    ''' </summary>
    ''' <param name="startMediaId">starting media in range</param>
    ''' <param name="endMediaId">ending media in range</param>
    ''' <param name="notificationReference">reference supplied by the client</param>
    ''' <returns>True if successful</returns>
    ''' -----------------------------------------------------------------------------------------------------------------------
    Public Async Function RequestMediaChangeNotificationAsync(ByVal startMediaId As Integer, ByVal endMediaId As Integer, ByVal notificationReference As Integer) As Task(Of BooleanResult) Implements ICredentialsSr.RequestMediaChangeNotificationAsync
        Const DebugFunctionName As String = NameOf(RequestMediaChangeNotificationAsync)
        ___BRDebug.EnterMethod2(DebugMode.Middle, $"start: {startMediaId}, end: {endMediaId}", DebugFunctionName)

        Try
            ' The lookup is keyed by this call's SignalR connection id; an exception from it or
            ' from any later step reaches the Catch block, which reports it under the same
            ' message.
            Dim RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            RemoteConnection.UpdateMessageReceivedDate()

            ' The hub instance is passed along with the range and the client's own reference, and
            ' the connection's BooleanResult is logged and returned unchanged.
            Dim Result = Await RemoteConnection.RequestMediaChangeNotificationAsync(Me, startMediaId, endMediaId, notificationReference)
            ___BRDebug.Append($"result: '{Result}'", DebugMode.Middle)
            Return Result

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True)
            ' A failure becomes a False result holding the exception, so the client always
            ' receives a BooleanResult.
            Return New BooleanResult(False, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Middle, , DebugFunctionName)
        End Try
    End Function


    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' add image attachment to news story
    ''' </summary>
    ''' <param name="storyReference">story reference to add foreign key to attachment table</param>
    ''' <param name="filename">name of attachment</param>
    ''' <param name="data">image file</param>
    ''' <returns>success or error message</returns>
    ''' ----------------------------------------------------------------------------------------------------
    Public Async Function AddNewsStoryImageAttachment(storyReference As Integer, filename As String, data As Byte()) As Task(Of StringResult) Implements INewsSr.AddNewsStoryImageAttachment
        Const DebugFunctionName As String = NameOf(AddNewsStoryImageAttachment)
        ___BRDebug.EnterMethod2(DebugMode.Middle, "reference" & storyReference, DebugFunctionName)

        Try
            Dim RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)

            ' The null-conditional chain yields Nothing if the database, user, permissions or news
            ' section is missing, and Object.Equals(Nothing, True) is False. So any missing link
            ' counts as no edit permission.
            If Not Object.Equals(RemoteConnection.MyriadDatabase?.CurrentUser?.MyriadPermissions?.News?.CanEditStories, True) Then
                Return New StringResult(Nothing, PlayoutStringResources.NoPermissionsToEditStoriesText)
            End If

            ' The received date is refreshed only after the permission check passes; a refused
            ' request does not update it.
            RemoteConnection.UpdateMessageReceivedDate()

            ' Checks run in this order: edit permission, then the remote news feature, then an
            ' open news database. Each failure returns a Nothing value with its own message.
            If Not RemoteConnection.CanRemoteAccessMyriadNews Then
                ___BRDebug.Append("Does not have Myriad News feature", DebugMode.Middle)
                Return New StringResult(Nothing, RESStringResources.StationNotEnabledForRemoteMyriadNewsAccessText)
            End If

            If RemoteConnection.MyriadNewsDatabase Is Nothing Then
                Return New StringResult(Nothing, PlayoutStringResources.NoNewsDatabaseOpenText)
            End If

            ' The filename and story reference go to the connection's log before the write is
            ' attempted, so an attempt that later fails still appears in the log.
            RemoteConnection.AddToLog(String.Format(PlayoutStringResources.AddingAttachmentValueToStoryReferenceValueText, filename, storyReference), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)

            ' The news database's StringResult, success or error, is passed straight back to the
            ' caller.
            Return Await RemoteConnection.MyriadNewsDatabase.AddStoryImageAttachmentAsync(storyReference, filename, data)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True)
            Return New StringResult(Nothing, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Middle, , DebugFunctionName)
        End Try
    End Function


    ''' -----------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' get media statistics 
    ''' </summary>
    ''' <returns>null on error with error message</returns>
    ''' -----------------------------------------------------------------------------------------------------------------------
    Public Async Function ReadMediaStatistics(ByVal fullDetails As Boolean) As Task(Of ObjectResult(Of MediaStatistics)) Implements IDatabaseSr.ReadMediaStatistics
        Const DebugFunctionName As String = NameOf(ReadMediaStatistics)
        ___BRDebug.EnterMethod2(DebugMode.Middle, , DebugFunctionName)
        ' Awaiting an already completed task carries on at once without yielding.
        Await Task.CompletedTask

        Try
            Dim RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            RemoteConnection.UpdateMessageReceivedDate()

            With RemoteConnection
                ' Only MyriadUser is checked here; the database itself is then reached through the
                ' connection without a null check, so a failure there lands in the Catch block.
                If .MyriadUser Is Nothing Then
                    Return New ObjectResult(Of MediaStatistics)(Nothing, PlayoutStringResources.UserNotLoggedInText)
                End If

                ' fullDetails is forwarded untouched, and the database's result object is returned
                ' as is.
                Return Await .MyriadDatabase.Media.ReadMediaStatisticsAsync(fullDetails)
            End With

        Catch ex As Exception
            ' ReportError's returned text becomes the error message of the failed result, next to
            ' the exception.
            Dim ErrorMessage As String = ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True)
            Return New ObjectResult(Of MediaStatistics)(ErrorMessage, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Middle, , DebugFunctionName)
        End Try
    End Function


    ''' -----------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' get advanced media statistics report
    ''' </summary>
    ''' <returns>null on error with error message</returns>
    ''' -----------------------------------------------------------------------------------------------------------------------
    Public Async Function ReadAdvancedMediaStatistics(ByVal fullDetails As Boolean) As Task(Of ObjectResult(Of List(Of ReportItem))) Implements IReportsSr.ReadAdvancedMediaStatistics
        Const DebugFunctionName As String = NameOf(ReadAdvancedMediaStatistics)
        ___BRDebug.EnterMethod2(DebugMode.Middle, , DebugFunctionName)
        Await Task.CompletedTask

        Try
            Dim RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            RemoteConnection.UpdateMessageReceivedDate()

            With RemoteConnection
                If .MyriadUser Is Nothing Then
                    Return New ObjectResult(Of List(Of ReportItem))(Nothing, PlayoutStringResources.UserNotLoggedInText)
                End If

                ' The report needs the connection's media and its attributes station id before it
                ' can produce anything, so both are set before CreateReportWorkAsync runs.
                Dim report = New MediaStatisticsReport
                report.Media = .MyriadDatabase.Media
                report.AttributesStationId = .AttributesStationId

                Dim ReportData As New List(Of ReportItem)
                ' The report fills ReportData in place and returns only a success flag; the two
                ' other arguments are passed as Nothing.
                Dim Result = Await report.CreateReportWorkAsync(ReportData, Nothing, Nothing)
                ' When the report fails, any partly filled list is thrown away and the client
                ' receives a fixed message instead.
                If Not Result Then Return New ObjectResult(Of List(Of ReportItem))(Nothing, "couldn't create the report")

                ' On success the filled list is wrapped as the result's value with no error
                ' message.
                Return New ObjectResult(Of List(Of ReportItem))(ReportData)
            End With

        Catch ex As Exception
            Dim ErrorMessage As String = ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True)
            Return New ObjectResult(Of List(Of ReportItem))(ErrorMessage, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Middle, , DebugFunctionName)
        End Try
    End Function

End Class
