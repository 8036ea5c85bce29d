Imports System.Security

Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6
Imports GaldeLio.MyriadRemote6.Core


Public Class RemoteConnectionManager

    ''' <summary>
    ''' Every read or change of _QueuedConnections must hold this lock.
    ''' </summary>
    Private Shared ReadOnly _QueuedConnectionsLock As New Object
    Private Shared ReadOnly _QueuedConnections As New List(Of RemoteConnection)
    Private Shared ReadOnly UserRemotePreferences As New System.Collections.Concurrent.ConcurrentDictionary(Of String, RemotePreferences)

    ''' <summary>
    ''' Creates a connection for the user, loads the user's preferences and
    ''' remote preferences, and adds the connection to the queue.
    ''' </summary>
    Friend Shared Function QueueNewUserConnection(theUser As MyriadUser, sessionId As String, connectionType As SessionInformation.ConnectionTypeEnum) As RemoteConnection

        Dim NewConnection As RemoteConnection = New RemoteConnection(sessionId, theUser.LoginName)
        With NewConnection
            .ConnectDateTimeUtc = Now.ToUniversalTime
            .ConnectionType = connectionType
            If theUser.IsSystemAccount Then
                .IsGaldeLioSystemAccount = True
            End If
        End With

        With theUser
            Dim NewPreferences = Preferences.LoadUserPreferences(.LoginName, My.Application.SharedSettings.FileLocations.Users, My.Application.CmdLineSilent)
            If NewPreferences IsNot Nothing Then
                .Preferences = NewPreferences
                theUser.FillMyriadPermissions()
                'Really shouldnt get here but there may be data with uninitialised media prefs
                'which would break the lists so we correct it here.
                If .Preferences.MediaItems.HomeItemMediaId = 0 Then
                    If theUser.MyriadPermissions?.MediaItems IsNot Nothing Then
                        If theUser.MyriadPermissions.MediaItems.PersonalMediaRangeStartId > 0 Then
                            .Preferences.MediaItems.HomeItemMediaId = theUser.MyriadPermissions.MediaItems.PersonalMediaRangeStartId
                        End If
                    End If
                End If
            End If

            ' These grants come after FillMyriadPermissions, so they apply on top of whatever
            ' it filled in.
            If .IsSystemAccount Then
                'We just let system accounts have all permissions...
                .DirectoryPermissions.CanEditUsersAnywhere = True

                With .MyriadPermissions
                    .General.CanAccessRemotely = True
                    .General.CanUsePlayoutRemote = True
                    .General.CanUseMyriadAnywhereLive = True
                    .Log.CanEditOnAirHourAnywhere = True
                End With
            End If

        End With


        NewConnection.MyriadUser = theUser

        'Remote preferences

        Dim rp As RemotePreferences = Nothing

        'In-memory cache first

        If Not UserRemotePreferences.TryGetValue(theUser.LoginName, rp) Then
            'Try from file system
            Dim rpPath = System.IO.Path.Combine(theUser.Preferences.BaseDirectory, "RemotePreferences.json")
            Try
                rp = RemotePreferences.LoadFromFile(rpPath).Result
            Catch ex As Exception

            End Try

            If rp Is Nothing Then rp = New RemotePreferences(rpPath)

            UserRemotePreferences.TryAdd(theUser.LoginName, rp)
        End If

        NewConnection.RemotePreferences = rp

        'When we get a user connection, then we also give it the connection to the
        'directory database.
        With NewConnection
            .DirectoryDatabase = My.Application.DirectoryDatabase
            ' This sets the last-contact time, so a new connection starts as freshly
            ' contacted.
            .UpdateMessageReceivedDate()
        End With

        AddQueuedConnection(NewConnection)

        Return NewConnection

    End Function
    ''' <summary>
    ''' Adds a connection to the queue if it is not already queued.
    ''' </summary>
    ''' <param name="conn"></param>
    Public Shared Sub AddQueuedConnection(conn As RemoteConnection)

        SyncLock (_QueuedConnectionsLock)
            ' A connection that is already queued, as judged by Equals, is not added a second
            ' time.
            If _QueuedConnections.IndexOf(conn) < 0 Then
                _QueuedConnections.Add(conn)
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Removes the specified connection from the queue. Should only be
    ''' done when the connected user records a disconnection.
    ''' </summary>
    ''' <param name="conn"></param>
    Public Shared Sub RemoveQueuedConnection(conn As RemoteConnection)

        SyncLock (_QueuedConnectionsLock)
            ' Removing a connection that is not queued does nothing.
            _QueuedConnections.Remove(conn)
        End SyncLock

    End Sub

    ''' <summary>
    ''' This searches the edit engine's active connections, not the queue. It never updates the
    ''' last-contact time.
    ''' </summary>
    Public Shared Function GetFromSessionId(sessionId As String) As RemoteConnection

        Dim connections = RemoteEditEngine.Current.GetActiveConnectionsBySessionId(sessionId)
        Dim conn = connections.FirstOrDefault
        If conn Is Nothing Then
            Throw New SecurityException(Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
        End If
        Return conn

    End Function

    Public Shared Function GetFromSessionId(sessionId As String, updateLastContacted As Boolean) As RemoteConnection

        Dim connections = RemoteEditEngine.Current.GetActiveConnectionsBySessionId(sessionId)
        Dim conn = connections.FirstOrDefault
        If conn Is Nothing Then
            Throw New SecurityException(Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
        End If

        If updateLastContacted Then conn.UpdateMessageReceivedDate()
        Return conn

    End Function

    ''' <summary>
    ''' Returns the first queued connection to a user. Doesn't update LastMessageReceived.
    ''' Err if not found.
    ''' </summary>
    Public Shared Function GetQueuedConnection(loginName As String, sessionId As String) As RemoteConnection

        SyncLock (_QueuedConnectionsLock)

            Dim conn As RemoteConnection = Nothing
            ' Nothing and an empty session id both compare as not greater than "", so either
            ' one skips the session match and goes straight to the login name.
            If sessionId > "" Then
                ' Both matches ignore case, and the first match in list order wins.
                conn = _QueuedConnections.Where(Function(c) String.Compare(c.SessionId, sessionId, True) = 0).FirstOrDefault
            End If
            If conn Is Nothing Then
                conn = _QueuedConnections.Where(Function(c) String.Compare(c.Username, loginName, True) = 0).FirstOrDefault
            End If
            ' A connection is returned only if it matches the session or the login name.
            ' Otherwise the caller gets a SecurityException instead of Nothing.
            If conn Is Nothing Then
                Throw New SecurityException(Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
            End If
            Return conn

        End SyncLock

    End Function


End Class
