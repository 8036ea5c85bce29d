' Hub methods for remote clients that save a news bulletin or a clock assignment set into the
' databases held by the caller's remote connection. Each call first looks up that connection from
' the hub context's connection id. It then checks features, permissions and open databases in a
' fixed order, and returns an IntegerResult with 0 and a message at the first failed check. After
' a successful write it logs the change, and may notify other clients or adjust which assignment
' set is the station default.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News.Bulletins
Imports GaldeLio.MyriadDatabaseCore6.News.Enums
Imports GaldeLio.MyriadDatabaseCore6.Schedule
Imports GaldeLio.MyriadDatabaseCore6.Schedule.Storage
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports Microsoft.AspNet.SignalR
Imports GeneralResources = GaldeLio.MyriadRemote6.Serverd.My.Resources.GeneralResources
Imports PlayoutStringResources = GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources
Imports RESStringResources = GaldeLio.MyriadRemote6.Serverd.My.Resources.RESStringResources

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

#Region "News"

    ''' <summary>
    ''' Interface entry point, which runs the flagged write with WriteFlags.None.
    ''' </summary>
    Public Async Function WriteClockAssignmentSet(ByVal assignmentSet As ClockAssignmentSet) As Task(Of IntegerResult) _
      Implements IScheduleSr.WriteClockAssignmentSet
        Return Await WriteClockAssignmentSetWithFlags(assignmentSet, WriteFlags.None)
    End Function

    ''' <summary>
    ''' Saves a bulletin and returns the database's IntegerResult; a Result above 0 means success.
    ''' Checks run in this order: edit permission, the news feature, then an open news database.
    ''' </summary>
    Public Async Function WriteNewsBulletin(ByVal bulletin As Bulletin) As Task(Of IntegerResult)
        ___BRDebug.EnterMethod2(DebugMode.Remote, "", "WriteNewsBulletin", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-News.vb", 719)
        Try
            Dim rc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            ' Any missing link in the user, permissions or News chain yields Nothing, and
            ' Equals(Nothing, True) is False, so the call is rejected. The rejection is logged as
            ' a warning.
            If Not Equals(rc.MyriadDatabase?.CurrentUser?.MyriadPermissions?.News?.CanEditStories, True) Then
                rc.AddToLog(String.Format(PlayoutStringResources.WriteBulletinValueRejectedNoEditPermissionText, bulletin.Title), AppLogItemStruct.SourceTypeEnum.Network, LoggingLevelEnum.Warning)
                Return New IntegerResult(0, PlayoutStringResources.NoPermissionsToEditBulletinsText)
            End If

            ' Runs only after the permission check passes, so a rejected caller does not refresh
            ' the connection's last-message date.
            rc.UpdateMessageReceivedDate()
            Dim result As IntegerResult
            If Not rc.CanRemoteAccessMyriadNews Then
                Dim s As String = "Does not have Myriad News feature"
                ___BRDebug.Append(s, DebugMode.Remote, DebugIndent.None)
                Return New IntegerResult(0, RESStringResources.StationNotEnabledForRemoteMyriadNewsAccessText)
            End If

            If rc.MyriadNewsDatabase Is Nothing Then
                Return New IntegerResult(0, PlayoutStringResources.NoNewsDatabaseOpenText)
            End If

            result = Await rc.MyriadNewsDatabase.WriteBulletinAsync(bulletin)
            ' A Nothing result or a Result of 0 or less is passed back unchanged, with no log
            ' entry.
            If result IsNot Nothing AndAlso result.Result > 0 Then
                ' A positive Reference on the incoming bulletin counts as an edit. A Reference of
                ' 0 or less counts as an add, and only edits raise the Updated callback.
                If bulletin.Reference > 0 Then
                    rc.AddToLog(String.Format(PlayoutStringResources.EditedBulletinValueText, bulletin.Title), AppLogItemStruct.SourceTypeEnum.Network, LoggingLevelEnum.Normal)
                    ' Errors while building the info or sending the callback are discarded, so a
                    ' bulletin that has already been saved still returns its result.
                    Try
                        Dim info As New BulletinInfo(bulletin)
                        TriggerNewsCallback(info.Reference, NewsItemTypeEnum.Bulletin, ICallbackSr.NewsItemChangeTypeEnum.Updated, info)
                    Catch ex As Exception
                    End Try
                Else
                    rc.AddToLog(String.Format(PlayoutStringResources.AddedBulletinValueText, bulletin.Title), AppLogItemStruct.SourceTypeEnum.Network, LoggingLevelEnum.Normal)
                End If
            End If
            Return result
        Catch ex As Exception
            ' Any exception, including one thrown while looking up the connection, becomes a 0
            ' result that carries the exception.
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New IntegerResult(0, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Remote, "", "WriteNewsBulletin", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-News.vb", 767)
        End Try
    End Function

#End Region

#Region "Schedule"
    ''' <summary>
    ''' Saves a clock assignment set. It returns the set's reference on success, or 0 with a message
    ''' when a check fails, the dates overlap, or an exception occurs.
    ''' </summary>
    Public Async Function WriteClockAssignmentSetWithFlags(ByVal assignmentSet As ClockAssignmentSet, ByVal flags As WriteFlags) As Task(Of IntegerResult)
        ' Uses ?. because a Nothing assignmentSet is handled only after this trace call.
        ___BRDebug.EnterMethod2(DebugMode.Remote, "assignmentSet " & assignmentSet?.SetReference, "WriteClockAssignmentSetWithFlags", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Schedule.vb", 2644)
        If assignmentSet IsNot Nothing Then
            Dim rc As RemoteConnection
            Try
                rc = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
                rc.UpdateMessageReceivedDate()
                If rc.CanRemoteManageSchedule Then
                    ' A missing user or a missing Log permissions block is reported as not logged
                    ' in. The edit right itself is read from the General permissions.
                    If rc.MyriadUser?.MyriadPermissions?.Log IsNot Nothing Then
                        If rc.MyriadUser.MyriadPermissions.General.CanEditScheduleClocks Then
                            ' Reads the station's existing sets before the write, so the default
                            ' handling further down sees the state from before this save.
                            Dim existingAssignmentSets As List(Of IScheduleElement) = Await rc.MyriadDatabase.ScheduleStorage.ReadScheduleElementsAsync(ScheduleElementTypeEnum.ClockAssignmentSet, assignmentSet.StationId, False, Nothing, True)
                            If existingAssignmentSets IsNot Nothing Then
                                ' Takes the first existing set whose dates overlap the incoming
                                ' set; that set's name goes into the rejection message, and
                                ' nothing is written.
                                Dim clash As ClockAssignmentSetInfo = (From s In existingAssignmentSets Select info = CType(s, ClockAssignmentSetInfo) Where assignmentSet.IsOverlapping(info)).FirstOrDefault
                                If clash IsNot Nothing Then
                                    Dim outputString As String = String.Format(PlayoutStringResources.TheDateRangeForValueOverlapsWithValueText, assignmentSet.SetName, clash.ElementName)
                                    Return New IntegerResult(0, outputString)
                                End If
                            End If

                            rc.AddToLog(String.Format(PlayoutStringResources.WritingClockAssignmentSetValueText, assignmentSet.SetName), AppLogItemStruct.SourceTypeEnum.Network, LoggingLevelEnum.Normal)
                            Dim result As BooleanResult = Await rc.MyriadDatabase.ScheduleStorage.WriteClockAssignmentSetAsync(assignmentSet, flags)

                            ' The replication date is stamped after every write attempt by a
                            ' replication client, whether or not the write succeeded.
                            If rc.IsReplicationClient = True Then
                                rc.MyriadDatabase?.GetStationSettings(assignmentSet.StationId, True)?.SetLastScheduleReplicationDate(DateTime.UtcNow)
                            End If

                            ' A Nothing result makes this comparison Nothing, so that case takes
                            ' the Else branch along with a False result.
                            If result?.Result = True Then
                                ' When the saved set is marked default and another existing set
                                ' was already default, this set is made the station default. For
                                ' example, if set 3 was the default and set 7 is saved with
                                ' IsDefault, clash2 is set 3, SetClockAssignmentSetAsDefaultAsync
                                ' is called with 7, and the method returns 7.
                                If assignmentSet.IsDefault = True AndAlso existingAssignmentSets IsNot Nothing Then
                                    Dim clash2 As ClockAssignmentSetInfo = (From s In existingAssignmentSets Select info = CType(s, ClockAssignmentSetInfo) Where info.IsDefault AndAlso info.SetReference <> assignmentSet.SetReference).FirstOrDefault
                                    If clash2 IsNot Nothing Then
                                        Await rc.MyriadDatabase.ScheduleStorage.SetClockAssignmentSetAsDefaultAsync(assignmentSet.StationId, assignmentSet.SetReference, True)
                                    End If
                                End If
                                Return New IntegerResult(assignmentSet.SetReference)
                            Else
                                Return New IntegerResult(result)
                            End If
                        Else
                            Dim s As String = "Doesn't have CanEditScheduleClocks permissions"
                            ___BRDebug.Append(s, DebugMode.Remote, DebugIndent.None)
                            Return New IntegerResult(0, PlayoutStringResources.NoPermissionsToAssignClocksText)
                        End If
                    Else
                        Dim s As String = "Not logged in"
                        ___BRDebug.Append(s, DebugMode.Remote, DebugIndent.None)
                        Return New IntegerResult(0, GeneralResources.NotLoggedInText)
                    End If
                Else
                    Dim s As String = "Does not have Manage Schedule feature"
                    ___BRDebug.Append(s, DebugMode.Remote, DebugIndent.None)
                    Return New IntegerResult(0, RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
                End If
            Catch ex As Exception
                ' Any exception in the checks or writes, including one from a missing connection,
                ' returns 0 with the exception attached.
                ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
                Return New IntegerResult(0, ex)
            Finally
                ___BRDebug.ExitMethod2(DebugMode.Remote, "", "WriteClockAssignmentSetWithFlags", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Schedule.vb", 2735)
            End Try
        Else
            ' The Try/Finally is skipped on this branch, so the exit trace is written here
            ' directly.
            ___BRDebug.ExitMethod2(DebugMode.Remote, "No assignmentSet", "WriteClockAssignmentSetWithFlags", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Schedule.vb", 2647)
            Return New IntegerResult(0, PlayoutStringResources.NoAssignmentSetSuppliedText)
        End If
    End Function

#End Region

End Class
