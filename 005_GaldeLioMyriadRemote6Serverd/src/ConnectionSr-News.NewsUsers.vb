' Serves the remote hub's Myriad News user lists: one call returns every user allowed to use
' Myriad News, and the other returns only those who may approve stories. Both public methods find
' the caller's RemoteConnection from the SignalR connection id and check feature and database
' availability. They then answer from a per-connection cache of all news users that lives for two
' minutes. When that cache is missing or stale they call ReadAllNewsUsersAsync, which rebuilds it
' from the directory database by reading each user's permissions, so both calls share one load.
Imports System.Threading
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.News
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements GaldeLio.MyriadRemote6.Core.IVoiceTracksSr,
        GaldeLio.MyriadPlayoutCore6.ICredentialsSr,
        GaldeLio.MyriadRemote6.Core.IDatabaseSr,
        GaldeLio.MyriadRemote6.Core.IFavouritesSr,
        GaldeLio.MyriadRemote6.Core.News.INewsSr,
        GaldeLio.MyriadNewsDatabaseCore6.INewsSr6,
        GaldeLio.MyriadRemote6.Core.IOcpSr,
        GaldeLio.MyriadRemote6.Core.IPlayHistorySr,
        GaldeLio.MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager,
        GaldeLio.MyriadRemote6.Core.IReportsSr,
        GaldeLio.MyriadRemote6.Core.IAnalysisSr,
        GaldeLio.MyriadRemote6.Core.ISessionSr,
        GaldeLio.MyriadPlayoutCore6.IStationSr,
        GaldeLio.MyriadRemote6.Core.MyriadTasks.ITasksSr,
        GaldeLio.MyriadRemote6.Core.IConnectionSr,
        GaldeLio.MyriadPlayoutCore6.Connections.RES.IDirectorySr,
        GaldeLio.MyriadRemote6.Core.IImporterGroupsSr,
        GaldeLio.MyriadPlayoutCore6.Connections.RES.ILogSr,
        GaldeLio.MyriadPlayoutCore6.Connections.RES.IMediaSr,
        GaldeLio.MyriadPlayoutCore6.Connections.RES.IScheduleSr,
        GaldeLio.MyriadRemote6.Core.ISecuritySr
#Region "News Database Connection"
    Public Async Function ReadAllAuthorUsers() As Task(Of ObjectResult(Of List(Of INewsSr.MyriadNewsUserInfo))) Implements INewsSr.ReadAllAuthorUsers
        ' Every exit path, including the early returns and any exception, reaches the Finally that
        ' calls exitMethod with this same tag.
        Dim methodTag As Long = DebugMaster.newTag()
        DebugMaster.enterMethod(methodTag)

        Try
            ' If no connection is found and Nothing comes back, the next line throws, and the
            ' outer Catch reports it with the couldn't-find-connection message.
            Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            conn.UpdateMessageReceivedDate() ' makes sure there won't be a timeout

            ' The checks run in a fixed order: the feature, then the news database, then the
            ' directory database. The first one that fails decides the message returned alongside
            ' a Nothing list.
            If Not conn.CanRemoteAccessMyriadNews Then
                DebugMaster.append("Does not have Myriad News feature")
                Return New ObjectResult(Of List(Of INewsSr.MyriadNewsUserInfo))(Nothing, My.Resources.RESStringResources.StationNotEnabledForRemoteMyriadNewsAccessText)
            End If

            If conn.MyriadNewsDatabase Is Nothing Then
                Return New ObjectResult(Of List(Of INewsSr.MyriadNewsUserInfo))(Nothing, My.Resources.PlayoutStringResources.NoNewsDatabaseOpenText)
            End If

            If conn.DirectoryDatabase Is Nothing Then
                Return New ObjectResult(Of List(Of INewsSr.MyriadNewsUserInfo))(Nothing, My.Resources.PlayoutStringResources.NoUserDatabaseOpenText)
            End If

            ' Use cache

            If conn.AllNewsUsers IsNot Nothing AndAlso conn.AllNewsUsersCacheExpiresUtc IsNot Nothing Then
                ' The comparison is inclusive. If the list was loaded at time T, it expires at T
                ' plus two minutes, and a call at exactly that moment is still served from the
                ' cache. One a second later clears the cache and reloads.
                If DateTime.UtcNow <= conn.AllNewsUsersCacheExpiresUtc.Value Then
                    'Use cache
                    Return New ObjectResult(Of List(Of INewsSr.MyriadNewsUserInfo))(conn.AllNewsUsers)
                Else
                    ' Cache Expired
                    conn.AllNewsUsersCacheExpiresUtc = Nothing
                    ' Both fields are cleared together so a failed reload leaves no stale list
                    ' behind. Only a successful ReadAllNewsUsersAsync sets them again.
                    conn.AllNewsUsers = Nothing
                End If
            End If

            Try

                ' The helper stores its result in conn.AllNewsUsers and resets the expiry rather
                ' than returning the list, so the list is read from the connection afterwards.
                If Await ReadAllNewsUsersAsync(conn) Then
                    Return New ObjectResult(Of List(Of INewsSr.MyriadNewsUserInfo))(conn.AllNewsUsers)
                Else
                    Return New ObjectResult(Of List(Of INewsSr.MyriadNewsUserInfo))(Nothing, My.Resources.PlayoutStringResources.NoUsersInSecurityDatabaseAllowedToUseMyriadNewsText)
                End If

            Catch err As Exception
                ' Errors from the reload go back to the client inside the result without being
                ' passed to reportError. Only the outer Catch reports.
                Return New ObjectResult(Of List(Of INewsSr.MyriadNewsUserInfo))(err)
            End Try

        Catch err As Exception
            ' This message is used for any exception outside the inner Try, not just a failed
            ' connection lookup.
            DebugMaster.reportError(My.Resources.RESStringResources.CouldntFindConnectionErrorText, err)
            Return New ObjectResult(Of List(Of INewsSr.MyriadNewsUserInfo))(err)
        Finally
            DebugMaster.exitMethod(methodTag)
        End Try
    End Function

    ''' <summary>
    ''' Follows ReadAllAuthorUsers step for step and differs only in narrowing the shared list to
    ''' users whose IsEditor flag is set.
    ''' </summary>
    Public Async Function ReadAllEditorUsers() As Task(Of ObjectResult(Of List(Of INewsSr.MyriadNewsUserInfo))) Implements INewsSr.ReadAllEditorUsers
        Dim methodTag As Long = DebugMaster.newTag()
        DebugMaster.enterMethod(methodTag)

        Try
            Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            conn.UpdateMessageReceivedDate() ' makes sure there won't be a timeout

            If Not conn.CanRemoteAccessMyriadNews Then
                DebugMaster.append("Does not have Myriad News feature")
                Return New ObjectResult(Of List(Of INewsSr.MyriadNewsUserInfo))(Nothing, My.Resources.RESStringResources.StationNotEnabledForRemoteMyriadNewsAccessText)
            End If

            If conn.MyriadNewsDatabase Is Nothing Then
                Return New ObjectResult(Of List(Of INewsSr.MyriadNewsUserInfo))(Nothing, My.Resources.PlayoutStringResources.NoNewsDatabaseOpenText)
            End If

            If conn.DirectoryDatabase Is Nothing Then
                Return New ObjectResult(Of List(Of INewsSr.MyriadNewsUserInfo))(Nothing, My.Resources.PlayoutStringResources.NoUserDatabaseOpenText)
            End If

            ' Use cache

            If conn.AllNewsUsers IsNot Nothing AndAlso conn.AllNewsUsersCacheExpiresUtc IsNot Nothing Then
                If DateTime.UtcNow <= conn.AllNewsUsersCacheExpiresUtc.Value Then
                    'Use cache
                    Return New ObjectResult(Of List(Of INewsSr.MyriadNewsUserInfo))(conn.AllNewsUsers.Where(Function(u) u.IsEditor).ToList)
                Else
                    ' Cache Expired
                    conn.AllNewsUsersCacheExpiresUtc = Nothing
                    conn.AllNewsUsers = Nothing
                End If
            End If

            Try

                If Await ReadAllNewsUsersAsync(conn) Then
                    Return New ObjectResult(Of List(Of INewsSr.MyriadNewsUserInfo))(conn.AllNewsUsers.Where(Function(u) u.IsEditor).ToList)
                Else
                    Return New ObjectResult(Of List(Of INewsSr.MyriadNewsUserInfo))(Nothing, My.Resources.PlayoutStringResources.NoUsersInSecurityDatabaseAllowedToUseMyriadNewsText)
                End If

            Catch err As Exception
                Return New ObjectResult(Of List(Of INewsSr.MyriadNewsUserInfo))(err)
            End Try

        Catch err As Exception
            DebugMaster.reportError(My.Resources.RESStringResources.CouldntFindConnectionErrorText, err)
            Return New ObjectResult(Of List(Of INewsSr.MyriadNewsUserInfo))(err)
        Finally
            DebugMaster.exitMethod(methodTag)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the connection's news-user cache and returns True on success. Any failure is
    ''' rethrown to the caller, and the cache fields stay as they were.
    ''' </summary>
    Private Async Function ReadAllNewsUsersAsync(conn As RemoteConnection) As Task(Of Boolean)
        Dim methodTag As Long = DebugMaster.newTag()
        DebugMaster.enterMethod(methodTag)

        Try

            ' The public callers already check this, so the throw only guards direct calls.
            If conn.DirectoryDatabase Is Nothing Then Throw New ArgumentException("Has no directory database selected")

#Disable Warning BC42025
            ' This listing supplies the reference, name and login name for each user. Permissions
            ' come from the full contact read for each user below.
            Dim allFoundUsers As List(Of Directory6.FilteredContact) = Await conn.DirectoryDatabase.ReadFilteredContactsAsync(New Directory6.FilterContactsParams With {.OnlyShowUsers = True}, True)
#Enable Warning BC42025

            Dim filteredUsers As New List(Of INewsSr.MyriadNewsUserInfo)


            For Each Record As Directory6.FilteredContact In allFoundUsers


                ' There is one awaited read per listed user, one after another, so load time grows
                ' with the number of directory users. A contact that reads back as Nothing is
                ' skipped.
                Dim user As Directory6.Contact = Await conn.DirectoryDatabase.ReadContactAsync(Record.Reference, True)
                If user IsNot Nothing Then
                    Dim permissionsUser As New MyriadDatabaseCore6.MyriadUser
                    ' The contact is copied into a MyriadUser so FillMyriadPermissions can fill
                    ' its MyriadPermissions before the news flags are tested.
                    user.CloneInto(permissionsUser)

                    permissionsUser.FillMyriadPermissions()

                    ' A user with no News permission block is excluded, the same as one whose
                    ' CanUseMyriadNews is False. A user who can use news but cannot approve
                    ' stories is added with IsEditor False, so they appear to ReadAllAuthorUsers
                    ' but not to ReadAllEditorUsers.
                    If permissionsUser?.MyriadPermissions?.News IsNot Nothing AndAlso permissionsUser.MyriadPermissions.News.CanUseMyriadNews Then
                        filteredUsers.Add(New INewsSr.MyriadNewsUserInfo With
                                {.UserReference = Record.Reference,
                                 .Name = Record.Name,
                                 .LoginName = Record.LoginName,
                                 .IsEditor = permissionsUser.MyriadPermissions.News.CanApproveStories
                                })
                    End If
                End If


            Next

            conn.AllNewsUsers = filteredUsers
            ' The two-minute lifetime starts when loading finishes rather than when it began, so a
            ' slow load still gets the full window.
            conn.AllNewsUsersCacheExpiresUtc = DateTime.UtcNow.AddMinutes(2)

            Return True

        Catch err As Exception
            Throw 'We throw because we need it set via the queue or if it is a directory should store the error in the connection object
        Finally
            DebugMaster.exitMethod(methodTag)
        End Try
    End Function

#End Region

End Class
