' Lets a remote client read schedule clock data for a station (clock names, show titles and full
' clock info records) and a name-sorted list of contacts that have login names. Each hub method
' looks up the caller's remote connection from the SignalR connection id, marks that a message was
' received, logs the request and reads from that connection's databases. Methods taking a station
' id replace a negative one with the connection's own station. Errors are caught and returned
' inside an ObjectResult instead of being thrown, and the Finally blocks close the debug trace
' opened on entry whether or not the call failed.
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6.Schedule.Ocp
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Schedule
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IScheduleSr

    ''' <summary>
    ''' The function is Async but contains no Await, so it runs to completion synchronously and
    ''' hands back an already finished task.
    ''' </summary>
    Public Async Function ReadClockNames(stationId As Integer) As Task(Of ObjectResult(Of List(Of Tuple(Of Integer, String)))) Implements IScheduleSr.ReadClockNames
        ___BRDebug.EnterMethod2(DebugMode.Remote, "stationId" & stationId)

        Try
            ' Any exception in this block, from the connection lookup or from the database read,
            ' is caught below and sent back to the client inside the result.
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            ' A negative id selects the caller's own station: -1 on a connection whose StationId
            ' is 3 reads station 3. Zero and positive ids are used as given.
            If stationId < 0 Then stationId = connection.StationId

            connection.AddToLog(String.Format(PlayoutStringResources.ReadingClockNamesValueText, stationId), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)

            Dim returnValue = connection.MyriadDatabase.ScheduleStorage.ReadClockNames(stationId, True)

            Return New ObjectResult(Of List(Of Tuple(Of Integer, String)))(returnValue)

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            ' Built from the exception alone, unlike the title and presenter methods, which also
            ' pass the message returned by ReportError.
            Return New ObjectResult(Of List(Of Tuple(Of Integer, String)))(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Remote, "")
        End Try
    End Function


    Public Async Function ReadClockShowTitles(stationId As Integer) As Task(Of ObjectResult(Of List(Of String))) Implements IScheduleSr.ReadClockShowTitles
        ___BRDebug.EnterMethod2(DebugMode.Remote, "stationId" & stationId)

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            If stationId < 0 Then stationId = connection.StationId

            connection.AddToLog(String.Format(PlayoutStringResources.ReadingClockNamesValueText, stationId), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)

            ' The storage call already yields an ObjectResult, so it is returned as is without
            ' wrapping.
            Dim returnValue = Await connection.MyriadDatabase.ScheduleStorage.ReadClockShowTitlesAsync(stationId)

            Return returnValue

        Catch ex As Exception
            Dim errorMessage = ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of List(Of String))(errorMessage, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Remote, "")
        End Try
    End Function

    ''' <summary>
    ''' Takes no station id, because presenters come from the directory database, not from the
    ''' station's schedule storage.
    ''' </summary>
    Public Async Function ReadClockShowPresenters() As Task(Of ObjectResult(Of List(Of (Integer, String)))) Implements IScheduleSr.ReadClockShowPresenters
        ___BRDebug.EnterMethod2(DebugMode.Remote, "")

        Try

            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            connection.AddToLog(PlayoutStringResources.ReadingShowPresentersText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)

            Dim returnContacts = Await connection.DirectoryDatabase.ReadContactsWithLoginNameAsync(True)
            Dim returnValue As New List(Of (Integer, String))

            ' Sorted by Name ascending, so the client gets presenters alphabetically as
            ' (Reference, Name) pairs, whatever order the directory returned.
            For Each contact In (From p In returnContacts Order By p.Name)
                returnValue.Add((contact.Reference, contact.Name))
            Next

            Return New ObjectResult(Of List(Of (Integer, String)))(returnValue)

        Catch ex As Exception
            Dim errorMessage = ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of List(Of (Integer, String)))(errorMessage, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Remote, "")
        End Try
    End Function


    ''' <summary>
    ''' The interface entry point always excludes deleted clocks by passing False to
    ''' ReadAllClockInfos.
    ''' </summary>
    Public Async Function ReadClockInfos(stationId As Integer) As Task(Of ObjectResult(Of List(Of ClockInfo))) Implements IScheduleSr.ReadClockInfos
        Return Await ReadAllClockInfos(stationId, False)
    End Function


    ''' <summary>
    ''' Not part of IScheduleSr. Callers choose through includeDeleted whether deleted clocks are
    ''' read from storage as well.
    ''' </summary>
    Public Async Function ReadAllClockInfos(stationId As Integer, includeDeleted As Boolean) As Task(Of ObjectResult(Of List(Of ClockInfo)))
        ___BRDebug.EnterMethod2(DebugMode.Remote, "stationId" & stationId)

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            If stationId < 0 Then stationId = connection.StationId

            connection.AddToLog(String.Format(PlayoutStringResources.ReadingClockInfosValueText, stationId), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)

            Dim returnValue = Await connection.MyriadDatabase.ScheduleStorage.ReadClockInfosAsync(stationId, includeDeleted, True)

            Return New ObjectResult(Of List(Of ClockInfo))(returnValue)

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            ' A failed read returns an ObjectResult carrying the exception instead of a list, so
            ' the client must check the result for an error before using the list.
            Return New ObjectResult(Of List(Of ClockInfo))(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Remote, "")
        End Try

    End Function

End Class
