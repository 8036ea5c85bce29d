' Exposes two SignalR hub methods for remote directory administration: one replaces a security
' group's permissions and the other searches the directory event history. Each method looks up the
' caller's RemoteConnection from the SignalR connection id and refreshes its message-received
' time. It then runs guard checks in a fixed order, and each failed check writes a debug line and
' returns a failed result with a localized message. The async directory database call runs only
' after every guard passes. Debug.EnterMethod is matched by Debug.ExitMethod on every exit path.
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.Directory6.DirectoryDatabase

Partial Public Class ConnectionSr : Inherits Microsoft.AspNet.SignalR.Hub(Of GaldeLio.MyriadRemote6.Core.ICallbackSr) : Implements GaldeLio.MyriadRemote6.Core.IVoiceTracksSr, GaldeLio.MyriadPlayoutCore6.ICredentialsSr, GaldeLio.MyriadRemote6.Core.IDatabaseSr, GaldeLio.MyriadRemote6.Core.IFavouritesSr, GaldeLio.MyriadRemote6.Core.News.INewsSr, GaldeLio.MyriadNewsDatabaseCore6.INewsSr6, GaldeLio.MyriadRemote6.Core.IOcpSr, GaldeLio.MyriadRemote6.Core.IPlayHistorySr, GaldeLio.MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager, GaldeLio.MyriadRemote6.Core.IReportsSr, GaldeLio.MyriadRemote6.Core.IAnalysisSr, GaldeLio.MyriadRemote6.Core.ISessionSr, GaldeLio.MyriadPlayoutCore6.IStationSr, GaldeLio.MyriadRemote6.Core.MyriadTasks.ITasksSr, GaldeLio.MyriadRemote6.Core.IConnectionSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.IDirectorySr, GaldeLio.MyriadRemote6.Core.IImporterGroupsSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.ILogSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.IMediaSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.IScheduleSr, GaldeLio.MyriadRemote6.Core.ISecuritySr

    ''' <summary>
    ''' Returns a successful BooleanResult only when all guards pass and the database write finishes
    ''' without throwing. Every other path returns False with a message or the caught exception.
    ''' </summary>
    Public Async Function WriteSecurityGroupPermissions(securityGroupReference As Integer, permissions As GaldeLio.Directory6.PermissionsList) As Task(Of BooleanResult) Implements GaldeLio.MyriadPlayoutCore6.Connections.RES.IDirectorySr.WriteSecurityGroupPermissions

        Debug.EnterMethod("WriteSecurityGroupPermissions")

        Try
            ' If no connection matches the id, the next line throws and the outer Catch reports it
            ' as a connection error.
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            connection.UpdateMessageReceivedDate()

            ' The null-conditional rejects a Nothing list, a list with Nothing Items, and an empty
            ' list with the same message. An empty permission set therefore can never be written.
            If permissions?.Items Is Nothing OrElse permissions.Items.Count = 0 Then
                Append("No permissions supplied")
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.NoPermissionsWereSuppliedText)
            End If

            ' Only a negative StationId counts as no station selected, so a StationId of 0 passes.
            If connection.StationId < 0 Then
                Append(My.Resources.DatabaseResources.NoStationSelectedText)
                Return New BooleanResult(False, My.Resources.DatabaseResources.NoStationSelectedText)
            End If

            If Not connection.CanRemoteManageDirectory Then
                Append("Does not have Manage Directory feature")
                Return New BooleanResult(False, My.Resources.RESStringResources.StationNotEnabledForRemoteDirectoryManagementText)
            End If

            ' The ?. treats a Nothing MyriadUser the same as missing DirectoryPermissions. The
            ' later casts in this method can then rely on a non-Nothing permissions object.
            If connection.DirectoryDatabase Is Nothing OrElse CType(connection.MyriadUser, Contact)?.DirectoryPermissions Is Nothing Then
                Append("Not logged in")
                Return New BooleanResult(False, My.Resources.GeneralResources.NotLoggedInText)
            End If

            If Not CType(connection.MyriadUser, Contact).DirectoryPermissions.CanEditUsersAnywhere Then
                Append("Doesn't have CanEditUsersAnywhere permissions")
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.DontHaveCorrectPermissionsToEditUsersRemotelyText)
            End If

            ' Writing needs both CanEditUsersAnywhere and CanEditDirectorySettings, whereas
            ' ReadDirectoryHistory checks only the first.
            If Not CType(connection.MyriadUser, Contact).DirectoryPermissions.CanEditDirectorySettings Then
                Append("Doesn't have CanEditDirectorySettings permissions")
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.NoPermissionsToReadWriteSecurityGroupsNeedDirectorySettingsPermissionText)
            End If

            ' A failure in the database write is returned as a failed result without going through
            ' ReportError, unlike failures in the lookup and guard steps.
            Try
                Await connection.DirectoryDatabase.WriteSecurityGroupPermissionsAsync(securityGroupReference, permissions, True)
                Return New BooleanResult(True)
            Catch ex As Exception
                Return New BooleanResult(ex)
            End Try

        Catch ex As Exception
            ' Any exception before the write ends up here and is reported with the
            ' couldn't-find-connection text, whatever its real cause.
            ReportError(My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New BooleanResult(ex)
        Finally
            Debug.ExitMethod()
        End Try

    End Function

    ''' <summary>
    ''' Builds an EventsSearchParams from the caller's filter values, reads the matching events, and
    ''' masks some Windows logins before returning the list. It applies the same guards as
    ''' WriteSecurityGroupPermissions except the directory-settings check.
    ''' </summary>
    Public Async Function ReadDirectoryHistory(params As GaldeLio.MyriadPlayoutCore6.Connections.RES.IDirectorySr.ReadDirectoryHistoryParams) As Task(Of ObjectResult(Of List(Of EventItem))) Implements GaldeLio.MyriadPlayoutCore6.Connections.RES.IDirectorySr.ReadDirectoryHistory

        Debug.EnterMethod("ReadDirectoryHistory")

        ' This check sits outside the Try, so the Finally never runs for it and Debug.ExitMethod() has to
        ' be called here to balance the Debug(2) above.
        If params Is Nothing Then
            Debug.ExitMethod("No params supplied")
            Return New ObjectResult(Of List(Of EventItem))(Nothing, My.Resources.CommandResources.ParamsWereNotSuppliedText)
        End If

        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            If connection.StationId < 0 Then
                Append(My.Resources.DatabaseResources.NoStationSelectedText)
                Return New ObjectResult(Of List(Of EventItem))(Nothing, My.Resources.DatabaseResources.NoStationSelectedText)
            End If

            If Not connection.CanRemoteManageDirectory Then
                Append("Does not have Manage Directory feature")
                Return New ObjectResult(Of List(Of EventItem))(Nothing, My.Resources.RESStringResources.StationNotEnabledForRemoteDirectoryManagementText)
            End If

            If connection.DirectoryDatabase Is Nothing OrElse CType(connection.MyriadUser, Contact)?.DirectoryPermissions Is Nothing Then
                Append("Not logged in")
                Return New ObjectResult(Of List(Of EventItem))(Nothing, My.Resources.GeneralResources.NotLoggedInText)
            End If

            If Not CType(connection.MyriadUser, Contact).DirectoryPermissions.CanEditUsersAnywhere Then
                Append("Doesn't have CanEditUsersAnywhere permissions")
                Return New ObjectResult(Of List(Of EventItem))(Nothing, My.Resources.PlayoutStringResources.DontHaveCorrectPermissionsToEditUsersRemotelyText)
            End If

            ' This log entry is written only after every guard passes, so rejected requests show
            ' up only through Append.
            connection.AddToLog(My.Resources.PlayoutStringResources.ReadingDirectoryHistoryText, GaldeLio.MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.Remote, GaldeLio.MyriadRemote6.Core.RemoteLogging.LoggingLevelEnum.Normal)

            Try
                Dim searchParams As EventsSearchParams
                searchParams = New EventsSearchParams
                With searchParams
                    ' A zero ApplicationAreaId or EventId means no filter, so that field stays
                    ' unset. For example, ApplicationAreaId 0 leaves ApplicationArea as Nothing.
                    If params.ApplicationAreaId <> 0 Then .ApplicationArea = New BrComboBoxItem With {.Key = params.ApplicationAreaId}
                    If params.EventId <> 0 Then .LogEvent = New BrComboBoxItem With {.Key = params.EventId}
                    ' The start and end dates are always copied, so whatever the caller sent
                    ' bounds the search.
                    .StartDate = params.StartDateTimeUtc
                    .EndDate = params.EndDateTimeUtc
                    ' ContactReference must be positive, so both 0 and negative values leave the
                    ' contact unfiltered.
                    If params.ContactReference > 0 Then .Contact = New BrComboBoxItem With {.Key = params.ContactReference}
                    ' Only Nothing skips the computer filter. An empty LocationName still sets it,
                    ' matching on Value with Key 0.
                    If params.LocationName IsNot Nothing Then .Computer = New BrComboBoxItem With {.Key = 0, .Value = params.LocationName}
                    .StationName = params.StationName
                    .Notes = params.Notes
                    .NotesIsWholeWord = params.NotesIsWholeWord
                    ' The enum's integer value becomes the combo key, and EventTypeFilterEnum.None
                    ' leaves the type unfiltered.
                    If params.EventType <> EventTypeFilterEnum.None Then .EventType = New BrComboBoxItem With {.Key = CInt(params.EventType)}
                    If params.AffectedHourUtc.HasValue Then .AffectedHourUtc = params.AffectedHourUtc
                    ' In Visual Basic a Nothing string compares equal to "", so this sets
                    ' ItemReference only for a non-empty value.
                    If params.ItemReference > "" Then .ItemReference = params.ItemReference
                    .SuccessType = params.SuccessType
                End With

                Dim events As List(Of EventItem) = Await connection.DirectoryDatabase.ReadEventsAsync(searchParams, True)

                ' Logins are masked only while Azure storage is connected. A Nothing result skips
                ' the loop and is returned as a successful result holding Nothing.
                If events IsNot Nothing AndAlso AzureMethods.AzureStorage.IsConnected Then
                    For Each item In events
                        ' Any login containing "USER MANAGER\" in any letter case is replaced, for
                        ' example "User Manager\abc". The item?. skips Nothing entries in the
                        ' list.
                        If item?.WindowsLogin > "" AndAlso item.WindowsLogin.IndexOf("USER MANAGER\", StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                            item.WindowsLogin = My.Resources.GeneralResources.NotApplicableInitialsText
                        End If
                    Next
                End If

                Return New ObjectResult(Of List(Of EventItem))(events)
            Catch ex As Exception
                Return New ObjectResult(Of List(Of EventItem))(ex)
            End Try

        Catch ex As Exception
            ' Errors from the connection lookup or the guards are reported here. Errors from the
            ' search itself were already returned by the inner Catch.
            ReportError(My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of List(Of EventItem))(ex)
        Finally
            Debug.ExitMethod()
        End Try

    End Function

End Class
