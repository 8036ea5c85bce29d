' Exposes three remote schedule-deck operations to SignalR clients: shuffling a category deck,
' squashing a category deck, and writing scheduling changes for deck items. Each one finds the
' caller's connection by its SignalR connection id, marks it as active, and then applies three
' checks in a fixed order: station feature, login, then scheduling permission. A failed check
' returns a result carrying FailMessage instead of throwing. Calls that pass write a user-sourced
' log entry and hand the work to the database's ScheduleStorage, and any exception ends as a
' failed result built from that exception.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Media
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IScheduleSr


#Region "Schedule"

    ''' <summary>
    ''' Returns the list of integer pairs that ShuffleDeckItemsAsync produces for the caller's
    ''' station, item type and category.
    ''' </summary>
    Public Async Function ShuffleDeckItems(itemType As MediaItemTypes, categoryNumber As Integer) As Threading.Tasks.Task(Of ObjectResult(Of List(Of Tuple(Of Integer, Integer)))) Implements IScheduleSr.ShuffleDeckItems
        __DebugMethodI($"itemType: {itemType}")

        Try
            Dim conn = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With conn

                ' Runs before the checks, so a rejected call still counts as activity on the
                ' connection.
                .UpdateMessageReceivedDate()

                Dim resultA As New ObjectResult(Of List(Of Tuple(Of Integer, Integer)))


                ' The station feature is checked before login, so a station without the feature
                ' gets that message whether or not a user is logged in.
                If Not .CanRemoteManageSchedule Then
                    __Append("Does not have Manage Schedule feature")
                    resultA.FailMessage = My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText
                    Return resultA
                End If

                ' A user counts as logged in only if the user, its permissions and the Log
                ' permissions all exist; nothing else reads Log here.
                If .MyriadUser Is Nothing OrElse .MyriadUser.MyriadPermissions Is Nothing OrElse .MyriadUser.MyriadPermissions.Log Is Nothing Then
                    __Append("Not logged in")
                    resultA.FailMessage = My.Resources.GeneralResources.NotLoggedInText
                    Return resultA
                End If

                If Not .MyriadUser.MyriadPermissions.General.CanSetMediaItemScheduling Then
                    __Append("Doesn't have CanSetMediaItemScheduling permissions")
                    resultA.FailMessage = My.Resources.PlayoutStringResources.NoPermissionsToEditMediaItemSchedulingCannotShuffleDeckText
                    Return resultA
                End If


                Try

                    ' The entry is written before the storage call, so a logged shuffle does not
                    ' mean the shuffle succeeded.
                    .AddToLog(String.Format(My.Resources.PlayoutStringResources.ShuffleValueCategoryMediaDeckText, itemType, categoryNumber), AppLogItemStruct.SourceTypeEnum.User, RemoteLogging.LoggingLevelEnum.Normal)

                    Dim result = resultA
                    ' The station comes from the connection and not from the client, so callers
                    ' can only shuffle their own station's decks.
                    result.Result = Await .MyriadDatabase.ScheduleStorage.ShuffleDeckItemsAsync(.StationId, itemType, categoryNumber, True)

                    Return result

                Catch ex As Exception
                    ' The outer handler below also catches this RemoteException, so a storage
                    ' failure comes back as a failed result and not as a hub error.
                    Throw New RemoteException(ex)
                End Try

            End With

        Catch ex As Exception
            ' Any exception inside the outer Try ends up here, including wrapped storage failures,
            ' even though the log text mentions only the connection lookup.
            __ReportError("couldn't find connection", ex)
            Return New ObjectResult(Of List(Of Tuple(Of Integer, Integer)))(ex)
        End Try

    End Function


    ''' <summary>
    ''' Follows the same flow as ShuffleDeckItems, but the result is the Boolean from
    ''' SquashDeckAsync.
    ''' </summary>
    Public Async Function SquashDeck(itemType As MediaItemTypes, categoryNumber As Integer) As Threading.Tasks.Task(Of BooleanResult) Implements IScheduleSr.SquashDeck
        __DebugMethodI($"itemType: {itemType}")

        Try
            Dim conn = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With conn

                .UpdateMessageReceivedDate()

                Dim resultA As New BooleanResult


                If Not .CanRemoteManageSchedule Then
                    __Append("Does not have Manage Schedule feature")
                    resultA.FailMessage = My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText
                    Return resultA
                End If

                If .MyriadUser Is Nothing OrElse .MyriadUser.MyriadPermissions Is Nothing OrElse .MyriadUser.MyriadPermissions.Log Is Nothing Then
                    __Append("Not logged in")
                    resultA.FailMessage = My.Resources.GeneralResources.NotLoggedInText
                    Return resultA
                End If

                If Not .MyriadUser.MyriadPermissions.General.CanSetMediaItemScheduling Then
                    __Append("Doesn't have CanSetMediaItemScheduling permissions")
                    ' This rejection text names squashing, so the client can tell which operation
                    ' was refused.
                    resultA.FailMessage = My.Resources.PlayoutStringResources.NoPermissionsToEditMediaItemSchedulingInfoCannotSquashDeckText
                    Return resultA
                End If

                Try

                    .AddToLog(String.Format(My.Resources.PlayoutStringResources.SquashingValueCategoryMediaDeckText, itemType, categoryNumber), AppLogItemStruct.SourceTypeEnum.User, RemoteLogging.LoggingLevelEnum.Normal)

                    Dim result = resultA
                    ' The station comes from the connection, as in the shuffle, and the trailing
                    ' True is passed unchanged.
                    result.Result = Await .MyriadDatabase.ScheduleStorage.SquashDeckAsync(.StationId, itemType, categoryNumber, True)

                    Return result

                Catch ex As Exception
                    ' Caught by the outer handler and turned into a failed BooleanResult.
                    Throw New RemoteException(ex)
                End Try

            End With

        Catch ex As Exception
            __ReportError("couldn't find connection", ex)
            Return New BooleanResult(ex)
        End Try

    End Function


    ''' <summary>
    ''' Unlike the other two operations, this one passes no station id, so the items alone decide
    ''' which deck entries are written.
    ''' </summary>
    Public Async Function WriteDeckItemSchedulingChanges(items As List(Of MediaDeckItem)) As Threading.Tasks.Task(Of BooleanResult) Implements IScheduleSr.WriteDeckItemSchedulingChanges
        __DebugMethod()

        Try
            Dim conn = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With conn

                .UpdateMessageReceivedDate()

                Dim resultA As New BooleanResult


                If Not .CanRemoteManageSchedule Then
                    __Append("Does not have Manage Schedule feature")
                    resultA.FailMessage = My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText
                    Return resultA
                End If

                If .MyriadUser Is Nothing OrElse .MyriadUser.MyriadPermissions Is Nothing OrElse .MyriadUser.MyriadPermissions.Log Is Nothing Then
                    __Append("Not logged in")
                    resultA.FailMessage = My.Resources.GeneralResources.NotLoggedInText
                    Return resultA
                End If

                If Not .MyriadUser.MyriadPermissions.General.CanSetMediaItemScheduling Then
                    __Append("Doesn't have CanSetMediaItemScheduling permissions")
                    resultA.FailMessage = My.Resources.PlayoutStringResources.NoPermissionsToEditMediaItemSchedulingInfoCannotChangeTheDeckText
                    Return resultA
                End If

                Try

                    ' The log entry has no item count or category, so it does not show which items
                    ' were written.
                    .AddToLog(My.Resources.PlayoutStringResources.WritingMediaDeckItemChangesText, AppLogItemStruct.SourceTypeEnum.User, RemoteLogging.LoggingLevelEnum.Normal)

                    Dim result = resultA
                    ' The client's list is handed over exactly as received, so ScheduleStorage
                    ' alone decides what happens with an empty list or Nothing.
                    result.Result = Await .MyriadDatabase.ScheduleStorage.WriteDeckItemSchedulingChangesAsync(items, True)

                    Return result

                Catch ex As Exception
                    Throw New RemoteException(ex)
                End Try

            End With

        Catch ex As Exception
            __ReportError("couldn't find connection", ex)
            ' Any failure, including a wrapped storage exception, becomes a BooleanResult built
            ' from the exception.
            Return New BooleanResult(ex)
        End Try

    End Function

#End Region

End Class
