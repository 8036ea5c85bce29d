' Forms the SignalR hub that serves remote clients, typed to the client callback interface and to
' the service interfaces its partial files implement. Both log readers here follow one pattern.
' They find the session's RemoteConnection from the SignalR connection id, mark a message as
' received, log the request, and read from the station's playout log. They then wrap either the
' data or the caught exception in an ObjectResult. Display items are also sanitised for the kind
' of client before they are returned.
Imports System.Threading
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources

Partial Public Class ConnectionSr
    Inherits Global.Microsoft.AspNet.SignalR.Hub(Of Global.GaldeLio.MyriadRemote6.Core.ICallbackSr)
    Implements Global.GaldeLio.MyriadRemote6.Core.IVoiceTracksSr,
        Global.GaldeLio.MyriadPlayoutCore6.ICredentialsSr,
        Global.GaldeLio.MyriadRemote6.Core.IDatabaseSr,
        Global.GaldeLio.MyriadRemote6.Core.IFavouritesSr,
        Global.GaldeLio.MyriadRemote6.Core.News.INewsSr,
        Global.GaldeLio.MyriadNewsDatabaseCore6.INewsSr6,
        Global.GaldeLio.MyriadRemote6.Core.IOcpSr,
        Global.GaldeLio.MyriadRemote6.Core.IPlayHistorySr,
        Global.GaldeLio.MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager,
        Global.GaldeLio.MyriadRemote6.Core.IReportsSr,
        Global.GaldeLio.MyriadRemote6.Core.IAnalysisSr,
        Global.GaldeLio.MyriadRemote6.Core.ISessionSr,
        Global.GaldeLio.MyriadPlayoutCore6.IStationSr,
        Global.GaldeLio.MyriadRemote6.Core.MyriadTasks.ITasksSr,
        Global.GaldeLio.MyriadRemote6.Core.IConnectionSr,
        Global.GaldeLio.MyriadPlayoutCore6.Connections.RES.IDirectorySr,
        Global.GaldeLio.MyriadRemote6.Core.IImporterGroupsSr,
        Global.GaldeLio.MyriadPlayoutCore6.Connections.RES.ILogSr,
        Global.GaldeLio.MyriadPlayoutCore6.Connections.RES.IMediaSr,
        Global.GaldeLio.MyriadPlayoutCore6.Connections.RES.IScheduleSr,
        Global.GaldeLio.MyriadRemote6.Core.ISecuritySr

#Region " Read Log "


    ''' <summary>
    ''' Returns the hour start items of a station's playout log between two UTC hours, without
    ''' sanitising them.
    ''' </summary>
    Public Async Function ReadLogHourStartItems(stationId As Integer, startHourUtc As Date, endHourUtc As Date) As Task(Of ObjectResult(Of List(Of ILog.HourStartItem))) Implements ILogSr.ReadLogHourStartItems

        Const debugThis = True
        If debugThis Then ___BRDebug.EnterMethod2(DebugMode.Trace, "stationId" & stationId)

        Dim result As ObjectResult(Of List(Of ILog.HourStartItem))

        Try

            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            connection.UpdateMessageReceivedDate()

            Dim responseData As List(Of ILog.HourStartItem) = Nothing

            connection.AddToLog(String.Format(PlayoutStringResources.ReadLogStartItemsFromValueToValueText, startHourUtc, endHourUtc), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)
            ' CancellationToken.None means this read cannot be cancelled from here, even if the
            ' client disconnects.
            responseData = Await GetPlayoutLog(stationId).ReadHourStartItemsAsync(startHourUtc, endHourUtc, CancellationToken.None, True)

            result = New ObjectResult(Of List(Of ILog.HourStartItem))(responseData)

        Catch ex As Exception
            ' Any failure, from the session lookup through the log read, lands here and goes back
            ' to the client as an exception result instead of being thrown.
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            result = New ObjectResult(Of List(Of ILog.HourStartItem))(ex)
        Finally
            If debugThis Then ___BRDebug.ExitMethod2(DebugMode.Trace, "")
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Returns the log items between two sequences, with each item adjusted for the calling
    ''' client's mode and capabilities before it leaves the server.
    ''' </summary>
    Public Async Function ReadLogDisplayItems(stationId As Integer, startSequence As LogItemSequence, endSequence As LogItemSequence) As Task(Of ObjectResult(Of ILog.ReadDisplayItemsResult)) Implements ILogSr.ReadLogDisplayItems

        Const debugThis = True
        If debugThis Then ___BRDebug.EnterMethod2(DebugMode.Trace, "stationId" & stationId)

        Dim result As ObjectResult(Of ILog.ReadDisplayItemsResult)

        Try

            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            connection.UpdateMessageReceivedDate()

            Dim responseData As ILog.ReadDisplayItemsResult = Nothing

            connection.AddToLog(String.Format(PlayoutStringResources.ReadingLogItemsForValueToValueText, startSequence.ToString, endSequence.ToString), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)
            ' The log is held in a local so the same instance both supplies the items and is
            ' handed to SanitiseLogItem for each of them.
            Dim playoutLog = GetPlayoutLog(stationId)
            responseData = Await playoutLog.ReadDisplayItemsAsync(startSequence, endSequence, CancellationToken.None, True)

            ' The mode defaults to RemoteLogEditor and becomes OnAirStudioRemote only when the
            ' connection has a playout remote manager client that is the on-air controller.
            ' AndAlso keeps the IsOnAirController check from running on Nothing.
            Dim logMode = RemoteEditEngine.SanitiseLogItemConnModeEnum.RemoteLogEditor

            If connection.PlayoutRemoteManagerClient IsNot Nothing AndAlso connection.PlayoutRemoteManagerClient.IsOnAirController Then
                logMode = RemoteEditEngine.SanitiseLogItemConnModeEnum.OnAirStudioRemote
            End If

            ' A missing result or item list is returned as it is. Otherwise each item is sanitised
            ' in place, using the mode and the client's support for multiple attributes and time
            ' stretching, so the same responseData object carries the changes.
            If responseData IsNot Nothing AndAlso responseData.LogItems IsNot Nothing Then
                For Each item In responseData.LogItems
                    RemoteEditEngine.SanitiseLogItem(item, playoutLog, logMode, connection.ClientSupportsMultipleAttributes, connection.ClientSupportsTimeStretching)
                Next
            End If

            result = New ObjectResult(Of ILog.ReadDisplayItemsResult)(responseData)

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            result = New ObjectResult(Of ILog.ReadDisplayItemsResult)(ex)
        Finally
            If debugThis Then ___BRDebug.ExitMethod2(DebugMode.Trace, "")
        End Try

        Return result

    End Function

#End Region


#Region " Read Hours "

#End Region

End Class
