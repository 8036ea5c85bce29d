' Builds a tested or rejected items report for the remote connection that sent the request. The
' connection is looked up by session id and marked as active. Schedule management permission and a
' selected station are then required, and the request is written to the connection's log. The
' report takes the connection's database, log and date range. Its report type decides whether a
' log item or a media item, found through params.Reference, is attached. The report then fills a
' list, and each failure path returns an ObjectResult that carries either a message or the
' exception.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Reports
Imports GaldeLio.MyriadDatabaseCore6.Reports.SchedulingReports
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Partial Public Class ConnectionSr
Implements IScheduleSr

    Public Async Function ReadItemTestedRejectedItemsReport(params As IScheduleSr.ReadItemTestedRejectedItemsReportParams) As Task(Of ObjectResult(Of List(Of ReportItem))) Implements IScheduleSr.ReadItemTestedRejectedItemsReport
        Debug.EnterMethod()
        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With remoteConnection
                .UpdateMessageReceivedDate()

                ' Permission is checked first, so a connection lacking it is refused even when no
                ' station is selected.
                If Not .CanRemoteManageSchedule Then
                    Debug.Append("Does not have Manage Schedule feature")
                    Return New ObjectResult(Of List(Of ReportItem))(Nothing, RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
                End If

                ' A negative StationId counts as no station selected; for example, -1 stops here
                ' with that message.
                If .StationId < 0 Then
                    Debug.Append(My.Resources.DatabaseResources.NoStationSelectedText)
                    Return New ObjectResult(Of List(Of ReportItem))(Nothing, My.Resources.DatabaseResources.NoStationSelectedText)
                End If

                .AddToLog(My.Resources.PlayoutStringResources.ReadingTestedRejectedReportText, AppLogItemStruct.SourceTypeEnum.Attributes, RemoteLogging.LoggingLevelEnum.Essential)

                Dim report As New ItemTestedItemsReport(params.ReportType) With {.SilentMode = True}

                With report
                    .MyriadDatabase = remoteConnection.MyriadDatabase
                    .Log = remoteConnection.Log

                    .StartDateUtc = params.StartDateTimeUtc
                    .EndDateUtc = params.EndDateTimeUtc

                    ' Only these two report types attach a source item; any other type runs with
                    ' just the database, log and date range.
                    Select Case params.ReportType
                        Case ItemTestedItemsReport.ReportTypeEnum.ItemTestedInLogItem
                            Dim logItem = remoteConnection.Log.ReadItem(params.Reference)

                            If logItem Is Nothing Then
                                Debug.Append("Log item not found")
                                Return New ObjectResult(Of List(Of ReportItem))(Nothing, My.Resources.PlayoutStringResources.ItemNotFoundInTheScheduledLogText)
                            End If

                            .LogItem = logItem
                        Case ItemTestedItemsReport.ReportTypeEnum.ItemTestedMediaItem
                            ' Reference goes through CInt here, so a value it cannot convert
                            ' throws into the outer Catch, which reports it as a connection error.
                            Dim mediaItemResult = Await remoteConnection.MyriadDatabase.Media.ReadItemAsync(CInt(params.Reference), remoteConnection.StationId, remoteConnection.AttributesStationId)

                            ' Nothing means the read gave back no result object at all; this is
                            ' kept apart from a result that carries an error.
                            If mediaItemResult Is Nothing Then
                                Debug.Append("media item failed to read")
                                Return New ObjectResult(Of List(Of ReportItem))(Nothing, PlayoutStringResources.FailedToReadMediaItemFromDatabaseText)
                            End If

                            ' A read that returned a result without an item is passed back
                            ' wrapped, so the caller gets its outcome rather than a generic
                            ' message.
                            If mediaItemResult?.Result Is Nothing Then
                                Debug.Append($"media item could not be read: {mediaItemResult}")
                                Return New ObjectResult(Of List(Of ReportItem))(mediaItemResult)
                            End If

                            .MediaItem = mediaItemResult.Result
                    End Select

                    ' Empty until CreateReportWorkAsync adds the report rows to it.
                    Dim resultingList As New List(Of ReportItem)

                    ' Report failures are caught here, so they come back without the outer
                    ' handler's connection-error report.
                    Try

                        Dim result = Await report.CreateReportWorkAsync(resultingList)

                        ' A False result returns only a message, and the partly filled list is
                        ' dropped.
                        If Not result Then Return New ObjectResult(Of List(Of ReportItem))(Nothing, "couldn't create the report")

                        Return New ObjectResult(Of List(Of ReportItem))(resultingList)

                    Catch ex As Exception
                        Return New ObjectResult(Of List(Of ReportItem))(ex)
                    End Try
                End With
            End With
        Catch ex As Exception
            ' Reached by failures before report creation, such as the connection lookup, the log
            ' item read or the media read.
            ___BRDebug.ReportError(, "couldn't find connection", ex)

            Return New ObjectResult(Of List(Of ReportItem))(ex)
        Finally
            Debug.ExitMethod()
        End Try
    End Function

End Class
