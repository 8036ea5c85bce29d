' Keeps the server's shared runtime state about remote sessions: the merged feature set from
' station enablers, the list of live connections, per-user reconnect keys and the shared log.
' Connections enter through AddConnection, which wires their log events into the shared log and
' then reports the new count to metrics. Every read or change of the connection list goes through
' _ActiveConnectionsLock. Reconnect keys are handed out, checked and revoked under
' UserReconnectKeysLock, and each of those calls first purges expired keys. Log items from
' connections and the server end up on the console, coloured by severity.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadDatabaseCore6.Administration
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Serverd.ModGeneral
Imports GaldeLio.MyriadDatabaseCore6.GeoIp
Imports Newtonsoft.Json
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Partial Public Class RemoteEditEngine
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Merges one enabler into the shared feature set and can be called once per enabler. Feature
    ''' flags are only ever switched on, apart from AutoImporterAdministration and
    ''' OCPAdministration, which the latest Plus or Pro enabler overwrites.
    ''' </summary>
    Friend Sub UpdateEnabledFeaturesWithEnabler(enabler As StationEnablerCodeInfo, sharedEnabledFeatures As IConnectionSr.EnabledRESFeaturesInfo)

        If enabler Is Nothing OrElse sharedEnabledFeatures Is Nothing Then Exit Sub

        With enabler
            If .AnywhereNews Then
                sharedEnabledFeatures.News = True
                sharedEnabledFeatures.NewsMaxConcurrentUsers = Max(.AnywhereNewsMaxConcurrentUsers, sharedEnabledFeatures.NewsMaxConcurrentUsers)
                sharedEnabledFeatures.NewsUserMaxSessions = Max(.AnywhereNewsUserMaxSessions, sharedEnabledFeatures.NewsUserMaxSessions)
            End If

            If .AnywherePro Then
                sharedEnabledFeatures.StudioControl = True
            End If

            ' -1 means unlimited and 0 means not set. For example, enablers of 5, then 10, then 3
            ' leave 10. If the first enabler carries -1, the shared value becomes -1 and later
            ' values are ignored.
            Select Case sharedEnabledFeatures.MaxUserCount
                Case -1
                    ' Unlimited already - skip all possible other values
                Case 0
                    ' We have not been set yet - just take the first value that comes through which is not zero
                    sharedEnabledFeatures.MaxUserCount = enabler.MaxUserCount
                Case Else
                    If enabler.MaxUserCount > 0 Then
                        ' Take the greatest value we find
                        If enabler.MaxUserCount > sharedEnabledFeatures.MaxUserCount Then sharedEnabledFeatures.MaxUserCount = enabler.MaxUserCount
                    End If
            End Select

            ' Of course this needs automation/backend server access to the auto importer and the OCP
            If .AnywherePlus Or .AnywherePro Then
                sharedEnabledFeatures.SystemAdministration = True
                sharedEnabledFeatures.UserManagement = True
                sharedEnabledFeatures.MediaManagement = True
                sharedEnabledFeatures.RESAdministration = True
                ' When Azure storage is connected, the two admin features follow whether their
                ' settings text is present, and the enabler's own flags are ignored.
                If AzureStorage.IsConnected Then
                    sharedEnabledFeatures.AutoImporterAdministration = Not String.IsNullOrWhiteSpace(AzureStorage.CurrentSettings.AutoImporterSettings)
                    sharedEnabledFeatures.OCPAdministration = Not String.IsNullOrWhiteSpace(AzureStorage.CurrentSettings.OCPSettings)
                Else
                    sharedEnabledFeatures.AutoImporterAdministration = .AutoImporter
                    sharedEnabledFeatures.OCPAdministration = .Ocp
                End If
            End If

            If .AnywhereSchedule Then
                sharedEnabledFeatures.ScheduleManagement = True
                ' Don't store SchedulePresentation!!! - we have that engine installed on the server machine, so if we request it by module ID we get it
            End If

            If .AiVoiceLinks Then
                sharedEnabledFeatures.AiVoiceLinks = True
            End If
        End With

        ' These two fields are set again on every call, whatever the enabler holds.
        sharedEnabledFeatures.IsCloudStation = Current.InternalMyriadDatabase.IsDatabaseInAzure
        If AzureStorage.IsConnected AndAlso AzureStorage.CurrentSettings IsNot Nothing Then
            sharedEnabledFeatures.StorageType = AzureStorage.CurrentSettings.StorageType
        End If

    End Sub

#Region "Active connections"

    Public Property ActiveConnections() As ObservableCollection(Of RemoteConnection)
        Set(ByVal value As ObservableCollection(Of RemoteConnection))
            ' Only a different collection object triggers the change notification, so assigning
            ' the same instance again raises nothing.
            If (_ActiveConnections Is Nothing OrElse Not _ActiveConnections.Equals(value)) Then
                SyncLock (_ActiveConnectionsLock)
                    _ActiveConnections = value
                End SyncLock
                NotifyPropertyChanged("ActiveConnections")
            End If
        End Set
        Get
            Return _ActiveConnections
        End Get
    End Property

    ''' <summary>
    ''' Returns a snapshot copy, so callers can enumerate it while other threads add or remove
    ''' connections.
    ''' </summary>
    Public Function GetActiveConnections() As List(Of RemoteConnection)
        SyncLock (_ActiveConnectionsLock)
            Return _ActiveConnections.ToList
        End SyncLock
    End Function

    Public Function GetActiveConnections(stationId As Integer) As List(Of RemoteConnection)
        SyncLock (_ActiveConnectionsLock)
            Return _ActiveConnections.Where(Function(conn) conn.StationId = stationId).ToList
        End SyncLock
    End Function

    ''' <summary>
    ''' Groups live connections by client application type under the lock. For example, three web
    ''' clients and one desktop client give two pairs, counted 3 and 1.
    ''' </summary>
    Friend Function GetAllSessionStats() As List(Of (ClientApplicationTypeEnum, Integer))
        Dim sessionStats As New List(Of (ClientApplicationTypeEnum, Integer))
        SyncLock (_ActiveConnectionsLock)
            ' App type breakdown
            Dim appTypeCounts = (From conn In _ActiveConnections Group By conn.ClientApplicationType Into Group, Count()).ToList()
            For Each group In appTypeCounts
                sessionStats.Add((group.ClientApplicationType, group.Count))
            Next
        End SyncLock

        Return sessionStats
    End Function

    Friend Function GetAllSessionInformation(removeSecurity As Boolean) As List(Of SessionInformation)
        SyncLock (_ActiveConnectionsLock)
            ' The JSON round trip builds separate copies of the session objects, so
            ' RemoveSensitiveInformation strips the copies and not the live sessions.
            ' TypeNameHandling.Auto keeps derived session types intact through the round trip.
            If removeSecurity Then
                Dim allSessions = _ActiveConnections.Select(Function(conn) conn.GetSessionInformation()).ToList()
                Dim jSonSettings As New JsonSerializerSettings() With {
                .TypeNameHandling = TypeNameHandling.Auto
            }

                Dim allSessionsJson = JsonConvert.SerializeObject(allSessions, jSonSettings)
                Dim parsedSessionsList = JsonConvert.DeserializeObject(Of List(Of SessionInformation))(allSessionsJson, jSonSettings)
                For Each sessionInfoItem In parsedSessionsList
                    sessionInfoItem.RemoveSensitiveInformation()
                Next
                Return parsedSessionsList
            Else
                Return _ActiveConnections.Select(Function(conn) conn.GetSessionInformation()).ToList()
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns False only for a null connection; otherwise it always adds the connection and
    ''' returns True.
    ''' </summary>
    Public Function AddConnection(connection As RemoteConnection) As Boolean

        If connection Is Nothing Then Return False

        Dim duplicates = GetActiveConnectionsBySessionId(connection.SessionId)
        Dim isDuplicate As Boolean = If(duplicates Is Nothing, False, duplicates.Any())

        ' The handler is attached before InitialiseInstance, so log items raised during
        ' initialisation already reach the shared log.
        AddHandler connection.LogItemAdded, AddressOf RemoteConnectionLogItemAdded

        connection.InitialiseInstance(My.Application.LoggingBasePath, False)

        SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.RemoteSession, connection.GetShortSessionId(), String.Format(My.Resources.RemoteResources.AddingConnectionValueText, connection?.MyriadUser?.LoginName))

        ' The add runs on the dispatcher's thread, and Invoke waits for it to finish before the
        ' metrics count is taken, so that count includes the new connection.
        Dispatcher.Invoke(Sub()
                              SyncLock (_ActiveConnectionsLock)
                                  ActiveConnections.Add(connection)
                              End SyncLock
                          End Sub)

        SendCurrentConnectionCountToMetrics("ConnectionAdded")

        Return True
    End Function

#End Region

#Region "Shared/virtual connection code"

    ''' <summary>
    ''' Reads the list through Current rather than through this instance, and compares session IDs
    ''' by exact string match.
    ''' </summary>
    Public Function GetActiveConnectionsBySessionId(sessionId As String) As List(Of RemoteConnection)
        SyncLock (_ActiveConnectionsLock)
            Return Current.ActiveConnections.Where(Function(conn) conn.SessionId = sessionId).ToList
        End SyncLock
    End Function


    ''' <summary>
    ''' The action runs on a copy while the lock is held. Monitor locks are re-entrant, so an action
    ''' on this thread can still change ActiveConnections without breaking the loop.
    ''' </summary>
    Friend Sub ExecuteActionOnAllConnections(action As Action(Of RemoteConnection))
        SyncLock (_ActiveConnectionsLock)
            Dim activeConnectionsCopy As List(Of RemoteConnection) = Nothing

            SyncLock (_ActiveConnectionsLock)
                activeConnectionsCopy = ActiveConnections.Select(Function(conn) conn).ToList
            End SyncLock

            For Each connectionObject As RemoteConnection In activeConnectionsCopy
                action.Invoke(connectionObject)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' For current connection metrics collection - the point where we store the numbers
    ''' </summary>
    ''' <param name="reason">Either ConnectionRemoved or ConnectionAdded to model the history of the updates</param>
    Friend Sub SendCurrentConnectionCountToMetrics(reason As String)
        ' The reason entry is set before the Try, so the event is still sent with at least the
        ' reason if any count fails.
        Dim eventDict As New Dictionary(Of String, String)()
        eventDict("reason") = reason

        Try
            eventDict("currentConnectionCount") = CStr(ActiveConnections.Count)
            For Each clientApplicationGroup In GetAllSessionStats()
                ' Produces one key per application type, such as "AppTypeCount-" followed by the
                ' enum name.
                eventDict("AppTypeCount-" & clientApplicationGroup.Item1.ToString()) = CStr(clientApplicationGroup.Item2)
            Next

            ' Counts as news connections only those holding a news database.
            If EnabledFeatures.News Then eventDict("currentNewsConnectionCount") = CStr(ActiveConnections.Where(Function(a) a.MyriadNewsDatabase IsNot Nothing).Count())

        Catch ex As Exception

        End Try

        Metrics.LiveMetricsTrackEvent("ConnectionCountUpdate", eventDict)

    End Sub

#End Region

#Region "Processing timers"


    Private Sub _ProcessingTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _ProcessingTimer.Elapsed
        AudioFileProcessor.NextFiles()
        ' The timer is started again only once NextFiles has returned.
        _ProcessingTimer.Start()
    End Sub

    Friend ReadOnly Property UserReconnectKeys As Dictionary(Of String, UserReconnectKeySet)
        Get
            Return _UserReconnectKeys
        End Get
    End Property

    ''' <summary>
    ''' Usernames are upper-cased as dictionary keys, so lookups ignore case. Each call adds a key
    ''' and keeps the user's earlier keys, so a user can hold several valid keys at once.
    ''' </summary>
    Friend Function GenerateNewUserReconnectKey(userName As String) As String
        SyncLock (UserReconnectKeysLock)
            RunUserReconnectKeysHousekeeping()
            Dim myGuid = Guid.NewGuid().ToString()
            Dim keySet As UserReconnectKeySet = Nothing
            If UserReconnectKeys.TryGetValue(userName.ToUpper(), keySet) Then
                ' Removes any entry with the same GUID first, so the Add below cannot fail on a
                ' duplicate key.
                If keySet.ReconnectKeys.ContainsKey(myGuid) Then
                    keySet.ReconnectKeys.Remove(myGuid)
                End If
            Else
                keySet = New UserReconnectKeySet()
                UserReconnectKeys.Add(userName.ToUpper(), keySet)
            End If

            ' The expiry is stored in UTC, RECONNECTKEY_VALIDHOURS hours from now, and is compared
            ' against Date.UtcNow everywhere.
            keySet.ReconnectKeys.Add(myGuid, Date.UtcNow.AddHours(RECONNECTKEY_VALIDHOURS))

            Return myGuid
        End SyncLock
    End Function

    ''' <summary>
    ''' Checking a key does not use it up. It stays valid until it expires or RemoveUserReconnectKey
    ''' deletes it.
    ''' </summary>
    Friend Function ValidateUserReconnectKey(username As String, userCode As String) As Boolean
        If String.IsNullOrWhiteSpace(username) OrElse String.IsNullOrWhiteSpace(userCode) Then Return False

        SyncLock (UserReconnectKeysLock)
            RunUserReconnectKeysHousekeeping()
            Dim keySet As UserReconnectKeySet = Nothing

            If Not Current.UserReconnectKeys.TryGetValue(username.ToUpper(), keySet) Then Return False

            ' Okay, grab those
            Dim timeout As Date
            If Not keySet.ReconnectKeys.TryGetValue(userCode, timeout) Then Return False

            ' This check still matters because housekeeping may have skipped its purge within the
            ' last minute.
            If Date.UtcNow > timeout Then Return False

            Return True
        End SyncLock
    End Function

    Friend Function RemoveUserReconnectKey(username As String, reconnectKey As String) As Boolean
        If String.IsNullOrWhiteSpace(username) OrElse String.IsNullOrWhiteSpace(reconnectKey) Then Return False

        SyncLock (UserReconnectKeysLock)
            RunUserReconnectKeysHousekeeping()
            Dim keySet As UserReconnectKeySet = Nothing

            If Not Current.UserReconnectKeys.TryGetValue(username.ToUpper(), keySet) Then Return False

            ' Returns False when the key was not present for that user.
            Return keySet.ReconnectKeys.Remove(reconnectKey)
        End SyncLock
    End Function

    Friend Sub RunUserReconnectKeysHousekeeping()
        ' Runs at most once a minute. Date.MinValue marks that no run has happened yet, so the
        ' first call always purges.
        If _LastReconnectKeyHousekeepingRun > Date.MinValue AndAlso Date.UtcNow < _LastReconnectKeyHousekeepingRun.AddMinutes(1) Then Exit Sub

        SyncLock (UserReconnectKeysLock)
            ' Iterates over ToList copies so entries can be removed from the dictionaries inside
            ' the loops.
            For Each userSet In UserReconnectKeys.ToList()
                Dim keySet As UserReconnectKeySet = userSet.Value
                For Each key In keySet.ReconnectKeys.ToList()
                    If Date.UtcNow >= key.Value Then
                        Try
                            keySet.ReconnectKeys.Remove(key.Key)
                        Catch ex As Exception
                        End Try
                    End If
                Next
                keySet = Nothing
                ' Users left with no keys are dropped, so the next key for them creates a fresh
                ' set.
                If userSet.Value.ReconnectKeys.Count = 0 Then
                    Try
                        UserReconnectKeys.Remove(userSet.Key)
                    Catch ex As Exception
                    End Try
                End If
            Next
            ' The timestamp is set after the purge finishes, so the next run is one minute after
            ' this one.
            _LastReconnectKeyHousekeepingRun = Date.UtcNow
        End SyncLock
    End Sub

#End Region

#Region "Logging"

    Public ReadOnly Property SharedLogging As AppLog
        Get
            Return _SharedLogging
        End Get
    End Property

    Private Sub _SharedLogging_ItemAdded(ByVal sender As AppLog, ByVal item As AppLogItemStruct) Handles _SharedLogging.ItemAdded
        ' Colours the console by SourceInfo, matched without regard to case: "warn" is yellow,
        ' "error" is red, and everything else uses default colours. The colour is reset after
        ' every line, so it never carries over to the next write.
        If item.SourceInfo.Equals("warn", StringComparison.InvariantCultureIgnoreCase) Then
            Console.ForegroundColor = ConsoleColor.Yellow
        ElseIf item.SourceInfo.Equals("error", StringComparison.InvariantCultureIgnoreCase) Then
            Console.ForegroundColor = ConsoleColor.Red
        Else
            Console.ResetColor()
        End If
        Console.WriteLine(item.ToString)
        Console.ResetColor()
    End Sub

    ''' <summary>
    ''' Forwards each connection's log items into the shared log. They then reach the console
    ''' through _SharedLogging_ItemAdded.
    ''' </summary>
    Private Sub RemoteConnectionLogItemAdded(sender As RemoteConnection, logItem As AppLogItemStruct)
        SharedLogging.Add(logItem)
    End Sub

#End Region

End Class
