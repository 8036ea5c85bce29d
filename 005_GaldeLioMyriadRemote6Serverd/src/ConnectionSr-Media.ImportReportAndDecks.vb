' Serves three client calls on the remote SignalR hub: reading a media import report file from the
' logs folder, reading deck items for a media type and category, and checking a deck's integrity.
' Each method first resolves the caller's RemoteConnection from the SignalR connection id and
' refreshes its message-received date, then reads through that connection's database. Failures
' reach the client as an error wrapped in the returned result object, not as an exception.
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Items
Imports GaldeLio.MyriadDatabaseCore6.Media
Imports GaldeLio.MyriadDatabaseCore6.Schedule
Imports GaldeLio.MyriadDatabaseCore6.Schedule.Storage
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.Common6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports Microsoft.AspNet.SignalR
Imports System.IO

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IVoiceTracksSr
    Implements ICredentialsSr
    Implements IDatabaseSr
    Implements IFavouritesSr
    Implements GaldeLio.MyriadRemote6.Core.News.INewsSr
    Implements GaldeLio.MyriadNewsDatabaseCore6.INewsSr6
    Implements IOcpSr
    Implements IPlayHistorySr
    Implements GaldeLio.MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager
    Implements IReportsSr
    Implements IAnalysisSr
    Implements ISessionSr
    Implements IStationSr
    Implements GaldeLio.MyriadRemote6.Core.MyriadTasks.ITasksSr
    Implements IConnectionSr
    Implements IDirectorySr
    Implements IImporterGroupsSr
    Implements ILogSr
    Implements IMediaSr
    Implements IScheduleSr
    Implements ISecuritySr

#Region "Media Importer methods"

    Public Async Function GetMediaImportReportFile(stationId As Integer, filename As String) As Task(Of ObjectResult(Of String))
        ' The body has no other await, so this satisfies the Async signature while the method runs
        ' synchronously.
        Await Task.CompletedTask

        Dim rc As RemoteConnection = Nothing
        ' Any exception here, from the lookup or from the date update on the returned connection,
        ' is treated as an unauthenticated caller.
        Try
            rc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            rc.UpdateMessageReceivedDate()
        Catch ex As Exception
            Debug_ExitMethod($"No remote connection for Session Id {Context.ConnectionId}")
            Return New ObjectResult(Of String)(Nothing, My.Resources.GeneralResources.NotAuthenticatedText)
        End Try

        If stationId < 0 Then
            stationId = Max(rc.StationId, 0)
        End If

        Dim result As ObjectResult(Of String) = Nothing
        Try
            ' Path.GetFileName keeps only the last path segment, so the read stays in the
            ' ImportWizard folder under the logs location; for example "..\..\x.txt" becomes
            ' "x.txt".
            Dim path = IO.Path.Combine(rc.MyriadDatabase.FileLocations.Logs, "ImportWizard", IO.Path.GetFileName(filename))
            result = New ObjectResult(Of String)(File.ReadAllText(path))

        Catch ex As Exception
            ' A missing or unreadable file comes back as an error result carrying the exception,
            ' so the client sees the reason.
            result = New ObjectResult(Of String)(Nothing, ex)
        End Try

        Return result
    End Function

#End Region

    Public Async Function ReadDeckItems(itemType As MediaItemTypes, categoryNumber As Integer, order As ReadDeckItemsOrderEnum) As Task(Of ObjectResult(Of List(Of MediaDeckItemExtended))) Implements IScheduleSr.ReadDeckItems
        Debug_EnterMethod($"itemType: {itemType}, categoryNumber: {categoryNumber}, order: {order} ")
        Try
            Dim rc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With rc
                .UpdateMessageReceivedDate()

                Try

                    .AddToLog(String.Format(My.Resources.PlayoutStringResources.ReadMediaDeckItemsValueCategoryText, itemType, categoryNumber))

                    ' Category 0 selects a media search over the database; any other category
                    ' reads the stored deck from schedule storage with the requested order.
                    If categoryNumber = 0 Then
                        ' get local items from the database

                        Dim searchParams As New SearchMediaParams With {.AdvancedMode = True, .SilentMode = True}
                        searchParams.AttributesStationId = .AttributesStationId
                        searchParams.ItemType = itemType
                        searchParams.UseItemType = True
                        searchParams.AdditionalInfo = MediaItemAdditionalInfoEnum.Name
                        searchParams.UseCategory = True
                        searchParams.Category = 0

                        ' Only items carrying this attribute for the connection's attribute
                        ' station are returned.
                        searchParams.RequiredAttributes.Add(New ItemAttribute(.AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.Media, 1, 0))

                        Dim mediaResults As IMedia.SearchMediaResults = Await .MyriadDatabase.Media.SearchMediaAsync(searchParams)

                        If mediaResults?.Items IsNot Nothing Then

                            ' Each search item is wrapped as a MediaDeckItemExtended, so the
                            ' client gets the same type from either branch.
                            Dim result = New ObjectResult(Of List(Of MediaDeckItemExtended))(New List(Of MediaDeckItemExtended)(From i In mediaResults.Items Select New MediaDeckItemExtended(i)))

                            Return result
                        Else
                            ' With no item list, the search results object itself is handed to the
                            ' result, including when it is Nothing.
                            Dim result = New ObjectResult(Of List(Of MediaDeckItemExtended))(mediaResults)

                            Return result
                        End If
                    Else
                        ' get deck items from the schedule storage
                        Dim res As ObjectResult(Of List(Of MediaDeckItemExtended)) = Await .MyriadDatabase.ScheduleStorage.ReadDeckItemsAsync(.StationId, itemType, categoryNumber, order)
                        If res IsNot Nothing Then
                            ' Logs the item count, or "nothing" when storage returned a result
                            ' without a list.
                            Debug_Append($"Result: {If(res.Result Is Nothing, "nothing", res.Result.Count)}")
                        End If

                        Return res
                    End If

                Catch ex As Exception
                    ' Wrapping as RemoteException sends the failure to the outer handler, which
                    ' logs it and returns it as an error result.
                    Throw New RemoteException(ex)
                End Try
            End With

        Catch ex As Exception
            ' This handler receives lookup failures and also the rethrown database errors, so its
            ' message text covers more than a missing connection.
            ReportError(, "couldn't find connection", ex, True)
            Return New ObjectResult(Of List(Of MediaDeckItemExtended))(ex)

        Finally
            ' Runs on every return path, so each enter trace is paired with an exit.
            Debug_ExitMethod()
        End Try

    End Function

    Public Async Function CheckDeckIntegrityAsync(itemType As MediaItemTypes) As Task(Of BooleanResult) Implements IScheduleSr.CheckDeckIntegrityAsync
        Debug_EnterMethod($"itemType: {itemType}")

        Try
            Dim rc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With rc
                .UpdateMessageReceivedDate()

                ' Three checks run in order: station feature, login, then permission; the first
                ' that fails decides the message returned.
                If Not .CanRemoteManageSchedule Then
                    Debug_Append("Does not have Manage Schedule feature")
                    Return New BooleanResult(False, My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
                End If

                ' A missing user, permissions object or Log entry all count as not logged in; this
                ' check must stay before the next one, which reads MyriadUser.MyriadPermissions
                ' without null checks.
                If .MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                    Debug_Append("Not logged in")
                    Return New BooleanResult(False, My.Resources.GeneralResources.NotLoggedInText)
                End If

                If Not .MyriadUser.MyriadPermissions.General.CanSetMediaItemScheduling Then
                    Debug_Append("Doesn't have CanSetMediaItemScheduling permissions")
                    Return New BooleanResult(False, My.Resources.PlayoutStringResources.NoPermissionsToEditMediaItemSchedulingCannotCheckDeckIntegrityText)
                End If

                Try
                    .AddToLog(String.Format(My.Resources.PlayoutStringResources.CheckValueMediaDeckIntegrityText, itemType))

                    ' The storage call's boolean is passed straight back to the client as the
                    ' result.
                    Dim res As Boolean = Await .MyriadDatabase.ScheduleStorage.CheckDeckIntegrityAsync(.StationId, itemType, True)

                    Return New BooleanResult(res)

                Catch ex As Exception
                    Throw New RemoteException(ex)
                End Try
            End With

        Catch ex As Exception
            ReportError(, "couldn't find connection", ex, True)
            ' Lookup failures and wrapped storage errors both return a BooleanResult that carries
            ' the exception.
            Return New BooleanResult(ex)

        Finally
            Debug_ExitMethod()
        End Try

    End Function

End Class
