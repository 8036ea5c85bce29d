Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Media.IMedia
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

#Region "Media Items Modified Since Properties"

    ''' <summary>
    ''' Returns an object result from the database that lists all the media items modified since the date passed
    ''' </summary>
    ''' <param name="modifiedSinceUtc"></param>
    ''' <returns></returns>
    Public Async Function ReadMediaItemsModifiedSince(modifiedSinceUtc As Date?) As Task(Of ObjectResult(Of List(Of MediaItemsModifiedSinceResult))) Implements IMediaSr.ReadMediaItemsModifiedSince

        Try
            ' If the connection lookup or anything after it fails, the outer catch returns a
            ' failed result instead of throwing.
            Dim cnc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            'MEM - won't have a set message received date if a hanging connection
            With cnc
                ' This runs before logging and the query, so the received date is updated even
                ' when the read fails.
                .UpdateMessageReceivedDate()

                Try
                    .AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReadMediaItemsModifiedSinceValueText, modifiedSinceUtc), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Verbose)
                    ' Both IDs are passed as Nothing, so this is the same query as the ranged read
                    ' with no start or end ID.
                    Dim result = Await .MyriadDatabase.Media.ReadItemsModifiedSinceAsync(modifiedSinceUtc, Nothing, Nothing)
                    If result IsNot Nothing Then Debug.Append($"Result: {If(result.Result Is Nothing, "nothing", result.Result.Count)}")
                    Return result

                Catch ex As Exception

                    ' The outer catch picks this up and turns it into a failed result, so database
                    ' errors reach the client as a returned result, not as a hub error.
                    Throw New RemoteException(ex)

                End Try
            End With

        Catch ex As Exception
            Dim resultString = ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of List(Of MediaItemsModifiedSinceResult))(resultString, ex)

        End Try

    End Function

    ''' <summary>
    ''' Returns an object result from the database that lists all the media items modified since the date passed and within the passed range. If the start and end IDs are empty return all items
    ''' </summary>
    ''' <param name="modifiedSinceUtc"></param>
    ''' <returns></returns>
    Public Async Function ReadMediaItemsModifiedSinceByRange(modifiedSinceUtc As Date?, startMediaId As Integer?, endMediaId As Integer?) As Task(Of ObjectResult(Of List(Of MediaItemsModifiedSinceResult))) Implements IMediaSr.ReadMediaItemsModifiedSinceByRange

        Try
            Dim cnc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            'MEM - won't have a set message received date if a hanging connection
            With cnc
                .UpdateMessageReceivedDate()

                Try
                    .AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.ReadMediaItemsModifiedSinceInRangeToText, modifiedSinceUtc, startMediaId, endMediaId), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Verbose)
                    Dim result = Await .MyriadDatabase.Media.ReadItemsModifiedSinceAsync(modifiedSinceUtc, startMediaId, endMediaId)
                    If result IsNot Nothing Then Debug.Append($"Result: {If(result.Result Is Nothing, "nothing", result.Result.Count)}")
                    Return result

                Catch ex As Exception

                    Throw New RemoteException(ex)

                End Try
            End With

        Catch ex As Exception
            Dim resultString = ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of List(Of MediaItemsModifiedSinceResult))(resultString, ex)

        End Try

    End Function

#End Region

#Region "Search Properties"

    ''' <summary>
    ''' Returns an Object result from the database for all items matching the search criteria
    ''' </summary>
    ''' <param name="params"></param>
    ''' <returns></returns>
    Public Async Function SearchMediaAsync(params As SearchMediaParams) As Task(Of ObjectResult(Of SearchMediaResults)) Implements IMediaSr.SearchMediaAsync

        Try
            Debug.EnterMethod($"mediaIds: {If(params Is Nothing, "null", params.ToString)}")
            ' A null params returns before the connection lookup, so the message received date is
            ' not updated.
            If params Is Nothing Then
                Debug.ExitMethod("no search params")
                Return New ObjectResult(Of SearchMediaResults)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionNotFoundText)
            End If

            Dim cnc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            'MEM - won't have a set message received date if a hanging connection
            cnc.UpdateMessageReceivedDate()

            params.SilentMode = True 'don't record the read in the db record

            ' Only the service search is timed, not the logging or metrics work around it.
            Dim timer As Stopwatch = Stopwatch.StartNew()
            Dim result = Await cnc.ServiceInstance.SearchMediaAsync(params)
            timer.Stop()

            Debug.Append($"Result: {If(result?.Items Is Nothing, "nothing", result.Items.Count)}")
            ' A Nothing result gets past this check, because the missing message compares as empty
            ' and is not greater than "".
            If result?.FailOrExceptionMessage > "" Then Return New ObjectResult(Of SearchMediaResults)(result.FailMessage, result.Exception)

            ' A Nothing result is returned wrapped as it is, and no metrics are tracked for it.
            If result Is Nothing Then Return New ObjectResult(Of SearchMediaResults)(result)

            'Tracking
            Dim propDic As New Dictionary(Of String, String)
            Dim valDic As New Dictionary(Of String, Double)

            With params
                propDic("AdvancedMode") = .AdvancedMode

            End With

            ' The counts and duration are added only when Items exists. Without it the event still
            ' goes out with AdvancedMode alone. A duration is whole milliseconds, for example 250
            ' for a quarter-second search.
            If result.Items IsNot Nothing Then
                valDic("resultsCount") = result.Items.Count
                valDic("resultsLimitedTo") = result.NumberOfResultsLimitedTo
                valDic("timeTakenDuration") = timer.ElapsedMilliseconds
            End If
            _Metrics.TrackEvent("SearchMedia", propDic, valDic)

            'Return values
            Return New ObjectResult(Of SearchMediaResults)(result)

        Catch ex As Exception
            ' Any failure here, including in the service call, becomes a failed result built from
            ' the exception.
            Debug.ReportError(Nothing, "couldn't find connection", ex)
            Return New ObjectResult(Of SearchMediaResults)(ex)

        End Try

    End Function


#End Region

End Class
