' Remote SignalR hub calls that let a client read notification channels and read or write
' directory security groups. Each call finds the caller's remote connection from the SignalR
' connection id, marks it as active, and then runs feature and permission checks in order. The
' first check that fails returns a result object carrying a fail message, so most problems never
' reach the client as exceptions. Unexpected exceptions are reported and wrapped in the result.
' Writing groups also stores the client-supplied last-modified date, which
' ReadSecurityGroupsLastModifiedDate hands back so clients can compare it with their own copy.
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.Common6.LoggingCommon
Imports GaldeLio.MyriadCore6.Connections.Grpc.LicensingCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Notifications
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.Grpc.ServiceManagerCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.Directory6

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

#Region "INotifications"

    ''' <summary>
    ''' Checks run in this order: remote admin feature, logged-in user, then
    ''' CanEditDatabaseSettings. Only then is storage queried, with isEnabled passed through
    ''' unchanged.
    ''' </summary>
    Public Async Function ReadNotificationChannels(isEnabled As Boolean?) As Task(Of ObjectResult(Of List(Of ChannelBase))) _
        Implements IDatabaseSr.ReadNotificationChannels
        Try
            ' Any exception from here on lands in the outer Catch, including one from a Nothing
            ' connection being dereferenced. That Catch reports it under the
            ' couldn't-find-connection text, whatever the real cause.
            Dim rConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With rConnection
                ' This runs before any check, so even a rejected call counts as activity on the
                ' connection.
                .UpdateMessageReceivedDate()
                If Not .CanRemoteAdminister Then
                    rConnection.AddToLog(My.Resources.PlayoutStringResources.RejectedReadingNotificationChannelsRemoteAdminNotEnabledText)
                    Return New ObjectResult(Of List(Of ChannelBase)) With {.FailMessage = My.Resources.RemoteResources.RemoteAdminFeaturesNotEnabledErrorText}
                End If
                ' The null-conditional chain turns a missing user, missing permissions or missing
                ' General section into "not logged in". It must come before the next check, which
                ' dereferences General without guards.
                If .MyriadUser?.MyriadPermissions?.General Is Nothing Then
                    Return New ObjectResult(Of List(Of ChannelBase)) With {.FailMessage = My.Resources.GeneralResources.NotLoggedInText}
                End If
                If Not .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
                    Debug.Append("Doesn't have CanEditDatabaseSettings permissions")
                    Return New ObjectResult(Of List(Of ChannelBase)) With {.FailMessage = (My.Resources.PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsSoCannotReadNotificationChannelsText)}
                End If
                Dim result = Await .MyriadDatabase.NotificationManager.Storage.ReadChannelsAsync(isEnabled, True)
                ' The null-conditional keeps a Nothing result from throwing while it is logged.
                Debug.Append($"Result {result?.ToString()}")
                Return New ObjectResult(Of List(Of ChannelBase))(result)
            End With
        Catch ex As Exception
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of List(Of ChannelBase))(ex)
        End Try
    End Function

#End Region

#Region "Security"

    ''' <summary>
    ''' The checks here are: station selected, directory-management feature, directory login, then
    ''' CanEditUsersAnywhere. Unlike WriteSecurityGroups, this read does not check
    ''' CanRemoteAdminister or CanEditDatabaseSettings.
    ''' </summary>
    Public Async Function ReadSecurityGroups() As Task(Of ObjectResult(Of List(Of SecurityGroup))) Implements IDirectorySr.ReadSecurityGroups
        Try
            Dim rConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With rConnection
                .UpdateMessageReceivedDate()
                ' A negative StationId is taken to mean that no station is selected.
                If .StationId < 0 Then
                    Debug.Append(My.Resources.DatabaseResources.NoStationSelectedText)
                    Return New ObjectResult(Of List(Of SecurityGroup))(Nothing, My.Resources.DatabaseResources.NoStationSelectedText)
                End If
                If Not .CanRemoteManageDirectory Then
                    Debug.Append("Does not have Manage Directory feature")
                    Return New ObjectResult(Of List(Of SecurityGroup))(Nothing, My.Resources.RESStringResources.StationNotEnabledForRemoteDirectoryManagementText)
                End If
                ' DirectCast of a Nothing user gives Nothing, so the ?. yields Nothing and the
                ' call reports "not logged in". A user object that is not a Contact throws
                ' InvalidCastException, which the outer Catch then reports.
                If .DirectoryDatabase Is Nothing OrElse DirectCast(.MyriadUser, Contact)?.DirectoryPermissions Is Nothing Then
                    Debug.Append("Not logged in")
                    Return New ObjectResult(Of List(Of SecurityGroup))(Nothing, My.Resources.GeneralResources.NotLoggedInText)
                End If
                If Not DirectCast(.MyriadUser, Contact).DirectoryPermissions.CanEditUsersAnywhere Then
                    Debug.Append("Doesn't have CanEditUsersAnywhere permissions")
                    Return New ObjectResult(Of List(Of SecurityGroup))(Nothing, My.Resources.PlayoutStringResources.DontHaveCorrectPermissionsToEditUsersRemotelyText)
                End If
                ' A failure in the database read is returned inside the result without
                ' ReportError, so it is not logged as a connection error.
                Try
                    Dim result = Await .DirectoryDatabase.ReadSecurityGroupsAsync(True)
                    ' ToList builds a new list from the returned sequence. A Nothing result stays
                    ' Nothing and is still wrapped as a result.
                    Return New ObjectResult(Of List(Of SecurityGroup))(result?.ToList)
                Catch ex As Exception
                    Return New ObjectResult(Of List(Of SecurityGroup))(ex)
                End Try
            End With
        Catch ex As Exception
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of List(Of SecurityGroup))(ex)
        End Try
    End Function


    Public Async Function ReadSecurityGroupsLastModifiedDate() As Task(Of DateTimeResult) Implements IDirectorySr.ReadSecurityGroupsLastModifiedDate
        ' Awaiting a completed task only gives this Async function an Await. The date read below
        ' is synchronous.
        Await Task.CompletedTask
        Try
            Dim rConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With rConnection
                .UpdateMessageReceivedDate()
                ' No feature or permission checks guard this read. A Nothing DirectoryDatabase
                ' throws here and is handled by the Catch.
                Dim result = .DirectoryDatabase.ReadSecurityGroupsLastModifiedDate
                Debug.Append($"Result: {result.ToString}")
                Return New DateTimeResult(result)
            End With
        Catch ex As Exception
            ' The text returned by ReportError becomes the client's fail message.
            Return New DateTimeResult(ex) With {.FailMessage = ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)}
        End Try
    End Function

    Public Async Function WriteSecurityGroups(groups As List(Of SecurityGroup), params As IDirectorySr.WritePropertiesParams) As Task(Of BooleanResult) Implements IDirectorySr.WriteSecurityGroups
        Try
            ' A Nothing list is rejected before the connection lookup, so this path does not
            ' refresh the connection's message date.
            If groups Is Nothing Then Return New BooleanResult() With {.FailMessage = My.Resources.PlayoutStringResources.NoSecurityGroupsWereSuppliedText}
            Dim rConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With rConnection
                .UpdateMessageReceivedDate()
                ' This write requires every gate used by the two reads: remote admin, logged in,
                ' CanEditDatabaseSettings, the directory-management feature, directory login and
                ' CanEditUsersAnywhere.
                If Not .CanRemoteAdminister Then
                    rConnection.AddToLog(My.Resources.PlayoutStringResources.RejectedWriteDirectorySecurityGroupsRemoteAdminNotEnabled)
                    Return New BooleanResult(False, My.Resources.RemoteResources.RemoteAdminFeaturesNotEnabledErrorText)
                End If
                If .MyriadUser?.MyriadPermissions?.General Is Nothing Then
                    Return New BooleanResult() With {.FailMessage = My.Resources.GeneralResources.NotLoggedInText}
                End If
                If Not .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
                    Debug.Append("Doesn't have CanEditDatabaseSettings permissions")
                    Return New BooleanResult(False, (My.Resources.PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText))
                End If
                If Not .CanRemoteManageDirectory Then
                    Debug.Append("Does not have Manage Directory feature")
                    Return New BooleanResult(False, My.Resources.RESStringResources.StationNotEnabledForRemoteDirectoryManagementText)
                End If
                If .DirectoryDatabase Is Nothing OrElse DirectCast(.MyriadUser, Contact)?.DirectoryPermissions Is Nothing Then
                    Debug.Append("Not logged in")
                    Return New BooleanResult() With {.FailMessage = My.Resources.GeneralResources.NotLoggedInText}
                End If
                If Not DirectCast(.MyriadUser, Contact).DirectoryPermissions.CanEditUsersAnywhere Then
                    Debug.Append("Doesn't have CanEditUsersAnywhere permissions")
                    Return New BooleanResult(False, My.Resources.PlayoutStringResources.DontHaveCorrectPermissionsToEditUsersRemotelyText)
                End If
                ' The database result is returned to the client as-is, failures included.
                Dim result = Await .DirectoryDatabase.WriteSecurityGroupsAsync(groups)
                If IsSuccess(result) Then
                    rConnection.AddToLog(My.Resources.PlayoutStringResources.WrittenDatabaseSecurityGroupsText)
                    ' If params is Nothing, the expression evaluates to Nothing and If treats it
                    ' as False, so the date is skipped. The date is written only after a
                    ' successful group write, so a failed write never advances the stored
                    ' last-modified date.
                    If params?.LastModifiedDateUtc.HasValue Then
                        .DirectoryDatabase.WriteSecurityGroupsLastModifiedDate(params.LastModifiedDateUtc.Value)
                    End If
                End If
                Debug.Append($"Result {result?.ToString}")
                Return result
            End With
        Catch ex As Exception
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(ex)
        End Try
    End Function
#End Region

End Class
