Imports System.Collections.ObjectModel
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Directory6
Imports GaldeLio.Directory6.Directory
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadDatabaseCore6.RemoteEditInterface
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Serverd.RemoteConnectionManager

''' <summary>
''' Serves one remote client session against a Myriad database through the single RemoteConnection
''' held in Connection, which nearly every member reads. ConnectInternal must run first: it takes
''' the queued connection for the user and session, binds it to this instance, records a sign-in
''' event and registers it with RemoteEditEngine. Disconnect undoes this later. In between,
''' OpenDatabase attaches a MyriadDatabase to the connection, and the read, search and bulk-change
''' methods forward to that database or its log, then pass the results through the engine's sanitise
''' routines or attribute filters according to what the client supports. Most methods rethrow
''' failures wrapped in RemoteException, and usage is reported through the per-instance
''' ObjectWatcher.
''' </summary>
Public Class RemoteEditServerInstance
    ''' <summary>
    ''' Metrics tracker built around this instance; every TrackEvent call in the class goes through
    ''' it.
    ''' </summary>
    Private _Metrics As New ObjectWatcher(Me)

    ''' <summary>
    ''' Records a LogAction event tagged with the connection type and the given action. Connection
    ''' must already be set by ConnectInternal, otherwise the ConnectionType call dereferences
    ''' Nothing.
    ''' </summary>
    Private Sub AddLogActionToMetrics(ByVal action As String)
        _Metrics.TrackEvent("LogAction", GetPropertiesFromPairsArray("connectionType", Connection.ConnectionType().ToString(), "action", action), Nothing)
    End Sub
    ''' <summary>
    ''' Same shape as AddLogActionToMetrics but under the MediaAction event name, so media actions
    ''' and log actions are counted separately.
    ''' </summary>
    Private Sub AddMediaActionToMetrics(ByVal action As String)
        _Metrics.TrackEvent("MediaAction", GetPropertiesFromPairsArray("connectionType", Connection.ConnectionType().ToString(), "action", action), Nothing)
    End Sub

#Region "Connecting"

    Private _Connection As RemoteConnection
    ''' <summary>
    ''' The session's connection. It is assigned in ConnectInternal and read by almost every other
    ''' member, so calling those before a successful connect dereferences Nothing.
    ''' </summary>
    Private Property Connection As RemoteConnection
        Get
            Return _Connection
        End Get
        Set(value As RemoteConnection)
            _Connection = value
        End Set
    End Property

    ''' <summary>
    ''' Takes the queued connection and makes it this instance's connection. It stores the
    ''' connection on Me before building the sign-in event, because the event reads Me.Connection.
    ''' The connection is added to the engine before it is removed from the queue, and the Connect
    ''' metric is sent last.
    ''' </summary>
    Friend Function ConnectInternal(ByVal username As String, ByVal appType As ClientApplicationTypeEnum, ByVal sessionId As String) As RemoteConnection
        Const DEBUG_METHOD_NAME As String = "ConnectInternal"
        EnterMethod2(DebugMode.Downloaded, "", DEBUG_METHOD_NAME)

        Dim queuedConnection As RemoteConnection
        Try
            ' A failed lookup is wrapped in RemoteException before any field of this instance
            ' changes, so Connection keeps its previous value.
            queuedConnection = GetQueuedConnection(username, sessionId)
        Catch ex As Exception
            Throw New RemoteException(ex)
        End Try

        ' The connection is tied back to this instance and given the client type before anything
        ' else reads it. OpenDatabase later uses ClientApplicationType to decide whether
        ' replication information must be switched on.
        queuedConnection.ServiceInstance = Me
        queuedConnection.ClientApplicationType = appType
        Me.Connection = queuedConnection

        ' System accounts produce no sign-in event. Every other user gets a Login event with
        ' Success status, linked to their contact reference.
        If Not queuedConnection.IsGaldeLioSystemAccount Then
            Dim item As New EventItem(DirectoryEventTypeEnum.SignIn, DirectoryEventActionEnum.Login)
            With item
                .ContactReference = queuedConnection.MyriadUser.Reference
                ' The notes combine the login text, which names the directory database's product,
                ' with the remote-location text appended after it.
                .Notes = String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.LoginValueText, queuedConnection.DirectoryDatabase.ProductInfo.ProductName)
                .Notes &= String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.FromRemoteItemParenthesesText, queuedConnection.RemoteLocation)
                .Status = DirectoryEventStatusEnum.Success
                .IsSystemEvent = Me.Connection.LogClientApplicationActionsAsSystemEvent()
            End With
            ' The returned task is not awaited, so connecting does not wait for the event to be
            ' written.
            queuedConnection.DirectoryDatabase.AddEventAsync(item)
        End If

        RemoteEditEngine.Current.AddConnection(queuedConnection)

        RemoveQueuedConnection(queuedConnection)

        ' The Connect metric carries the connection type plus an AuthenticationSource entry built
        ' from the user's authentication methods.
        Dim metricProperties = GetPropertiesFromPairsArray("connectionType", queuedConnection.ConnectionType().ToString())
        metricProperties("AuthenticationSource") = queuedConnection.MyriadUser.AuthenticatedViaMethods.ToString()
        _Metrics.TrackEvent("Connect", metricProperties, Nothing)

        ExitMethod2(DebugMode.Downloaded, "", DEBUG_METHOD_NAME)
        Return queuedConnection
    End Function

    ''' <summary>
    ''' Tears the session down in guarded steps, so a failure in one step does not stop the later
    ''' ones. Logout-event errors are swallowed, database-close and removal errors are recorded
    ''' through AppendException2, and metric errors are ignored. When no connection was ever set,
    ''' only the trace calls run.
    ''' </summary>
    Public Sub Disconnect()
        Const DEBUG_METHOD_NAME As String = "Disconnect"
        EnterMethod2(DebugMode.Downloaded, "", DEBUG_METHOD_NAME)

        ' A local copy is kept so every later step works on the same connection object.
        Dim connectionReference As RemoteConnection = Connection
        If connectionReference IsNot Nothing Then

            ' The logout event is written only when a directory database exists and the account is
            ' not a system account.
            If connectionReference?.DirectoryDatabase IsNot Nothing Then
                Try
                    If Not connectionReference.IsGaldeLioSystemAccount Then
                        Dim item As New EventItem(DirectoryEventTypeEnum.SignIn, DirectoryEventActionEnum.Logout)
                        With item
                            .ContactReference = connectionReference.MyriadUser.Reference
                            .Notes = String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.LogoutValueFromRemoteValueText, connectionReference.DirectoryDatabase.ProductInfo.ProductName, connectionReference.RemoteLocation)
                            .Status = DirectoryEventStatusEnum.Success
                            .IsSystemEvent = connectionReference.LogClientApplicationActionsAsSystemEvent()
                        End With
                        connectionReference.DirectoryDatabase.AddEventAsync(item)
                    End If
                Catch ex As Exception ' don't want problems with directory database stopping the disconnection process
                End Try
            End If

            ' Remote preferences are flushed before the reference is cleared, so their contents
            ' are written out before they are dropped.
            If Connection IsNot Nothing Then
                Connection?.RemotePreferences?.Flush()
                Connection.RemotePreferences = Nothing
            End If
            Try
                ' CloseDatabase wraps its failures in RemoteException. Catching here lets the
                ' metric and the engine removal still run.
                CloseDatabase()
            Catch ex As Exception
                AppendException2(ex)
            End Try

            Try
                With connectionReference
                    Dim properties As New Dictionary(Of String, String)
                    ' Duration is in milliseconds from ConnectDateTimeUtc to now; a session
                    ' connected for 90 seconds reports 90000.
                    properties("connectedDuration") = (DateTime.UtcNow - .ConnectDateTimeUtc).TotalMilliseconds
                    ' The count is read before RemoveConnectionAsync is called in the next step.
                    properties("currentConnectionsCount") = RemoteEditEngine.Current.ActiveConnections.Count
                    _Metrics.TrackEvent("Disconnect", properties, Nothing)
                End With
            Catch
            End Try

            Try
                ' Removal from the engine comes last, after the database is closed. Its task is
                ' not awaited.
                RemoteEditEngine.Current.RemoveConnectionAsync(connectionReference)
            Catch ex As Exception
                AppendException2(ex)
            End Try
        End If

        ExitMethod2(DebugMode.Downloaded, "", DEBUG_METHOD_NAME)
    End Sub
#End Region

#Region "Communication"
    ''' <summary>
    ''' Opens a direct SQL connection to the configured single database and reads its database
    ''' descriptions. It returns a list with at most one entry: the description whose type is
    ''' MyriadDatabase and subtype SMT. When nothing matches, the list is empty.
    ''' </summary>
    Public Function GetDatabases() As IEnumerable(Of DatabaseDescription)
        Try
            Connection.AddToLog(MyriadDatabaseCore6.My.Resources.DatabaseResources.ReadingDatabasesText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)

            Dim returnList As New List(Of DatabaseDescription)

            Try
                ' The catalog is appended as a further key to the shared connection string, so
                ' that string must end where another "key=value;" pair can follow.
                Using sqlConnection As New SqlClient.SqlConnection(My.Application.SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString & "Initial Catalog=" & My.Application.RemoteEditServerSettings.SingleDatabaseName & ";")
                    sqlConnection.Open()

                    Dim databaseDescriptions As List(Of DatabaseDescription) = Databases.ReadDatabaseDescriptions(sqlConnection, Nothing, True)

                    If databaseDescriptions IsNot Nothing AndAlso databaseDescriptions.Count > 0 Then
                        ' SingleOrDefault gives Nothing when there is no match and throws
                        ' InvalidOperationException when two or more descriptions match. That
                        ' exception reaches the outer handler and becomes a RemoteException.
                        Dim singleDatabaseDescription = (From d In databaseDescriptions
                                                         Where d.DatabaseType = DatabaseDescription.DatabaseTypeEnum.MyriadDatabase AndAlso
                                                         d.DatabaseSubType = DatabaseSubTypeEnum.SMT
                                                         Select d).SingleOrDefault()
                        If singleDatabaseDescription IsNot Nothing AndAlso singleDatabaseDescription.DatabaseType = DatabaseDescription.DatabaseTypeEnum.MyriadDatabase Then
                            returnList.Add(singleDatabaseDescription)
                        End If
                    End If
                    sqlConnection.Close()
                End Using
            Catch
                ' The bare Throw keeps the original stack trace; the outer Catch then wraps the
                ' exception.
                Throw
            End Try

            ' The logged count is therefore 0 or 1.
            Connection.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.ReadValueDatabasesText, returnList.Count), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)

            Return returnList
        Catch ex As Exception
            Throw New RemoteException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Reads the station settings from the open database. Clients without multiple-attribute
    ''' support get them with the playlist-folder item type details removed.
    ''' </summary>
    Public Function GetStationSettings(ByVal stationId As Integer) As StationSettings
        Try
            With Connection
                .AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReadingStationSettingsValueText, stationId), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
                ' The explicit check gives a readable error instead of a null dereference when no
                ' database is open. The outer Catch still wraps it in RemoteException.
                If Connection.MyriadDatabase Is Nothing Then
                    Throw New InvalidOperationException(MyriadDatabaseCore6.My.Resources.DatabaseResources.ReadingStationSettingsRequiresAnOpenMyriadDatabaseErrorText)
                End If

                Dim stationSettings = .MyriadDatabase.GetStationSettings(stationId, True)

                ' Clients that don't support multiple attributes receive settings without the
                ' PlaylistFolder entry. When that entry is absent, the settings are returned
                ' unchanged.
                If stationSettings IsNot Nothing AndAlso Not Connection.ClientSupportsMultipleAttributes Then
                    Dim playlistFolderSettings As MyriadItemTypeDetailsClass = stationSettings.GetMyriadItemTypeDetails(MyriadItemTypes.PlaylistFolder)
                    If playlistFolderSettings IsNot Nothing Then
                        stationSettings.MyriadItemTypeDetails.Remove(playlistFolderSettings)
                    End If
                End If
                Return stationSettings
            End With
        Catch ex As Exception
            Throw New RemoteException(ex)
        End Try
    End Function
    ''' <summary>
    ''' Shuts down the smart info and research engines on every call, even when no database is open.
    ''' It then closes and clears the database, writing the closing message only if one was open.
    ''' Disconnect relies on it to release the database.
    ''' </summary>
    Public Sub CloseDatabase()
        Try
            With Connection
                .ShutdownSmartInfoEngine()
                .ShutdownResearchEngine()

                If .MyriadDatabase IsNot Nothing Then
                    .AddToLog(MyriadDatabaseCore6.My.Resources.DatabaseResources.ClosingDatabaseText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
                    .MyriadDatabase?.CloseDatabase()
                    .MyriadDatabase = Nothing
                End If
            End With

        Catch ex As Exception
            Throw New RemoteException(ex)
        End Try
    End Sub
    Public Sub CloseStation()
        Try
            Connection.AddToLog(MyriadDatabaseCore6.My.Resources.DatabaseResources.ClosingStationText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
            ' Only the station id changes; it is reset to -1 and the open database is left in
            ' place.
            Connection.StationId = -1

        Catch ex As Exception
            Throw New RemoteException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the file's last write time in UTC, but only when the media content is at a full
    ''' storage location. In every other case it returns Nothing, which for Date is Date.MinValue.
    ''' </summary>
    Public Function ReadMediaLocationLastModifiedUtc(ByVal mediaId As Integer) As Date
        Try
            Connection.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.ReadingMediaItemValueLastModifiedDateText, mediaId.ToInvariantString), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
            Dim mediaItem As MediaItem = Connection.MyriadDatabase.Media.ReadItem(mediaId, 0, MediaItemAdditionalInfoEnum.None, False, True)
            'NB: at present the only additional info retrieved for pre-Ultimo clients is total duration
            'We no longer need it, so can leave additional info as zero for sanitisation

            If mediaItem.ContentExists = ContentExistsEnum.None Then mediaItem.CheckContentExists()

            If mediaItem.ContentExists = ContentExistsEnum.FullStorageLocation Then
                Dim mediaInfo As New IO.FileInfo(mediaItem.MediaLocation)

                Return mediaInfo.LastWriteTimeUtc
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Throw New RemoteException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Thin wrapper over the database call; the log line records only the attribute type.
    ''' </summary>
    Public Function GetStationAttribute(ByVal stationId As Integer, ByVal itemType As MediaItemTypes, ByVal attributeType As Integer, ByVal attributeNumber As Integer) As StationAttribute
        Dim returnItems As StationAttribute = Nothing
        Try
            Connection.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.ReadingStationAttributeValueText, attributeType), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
            returnItems = Connection.MyriadDatabase.GetStationAttribute(stationId, itemType, attributeType, attributeNumber)
        Catch ex As Exception
            Throw New RemoteException(ex)
        End Try

        Return returnItems
    End Function

    ''' <summary>
    ''' Null arguments reach the database layer as -1. Clients without multiple-attribute support
    ''' receive only AutoPlay attributes: from three AutoPlay attributes and two others, they get
    ''' the three. A Nothing result from the database stays Nothing, and an empty list gives an
    ''' empty collection.
    ''' </summary>
    Public Function ReadStationAttributesSync(ByVal stationId As Integer?, ByVal itemType As MediaItemTypes?, ByVal attributeType As Integer?) As ObservableCollection(Of StationAttribute)
        Dim returnItems As ObservableCollection(Of StationAttribute) = Nothing
        Try

            Connection.AddToLog(MyriadDatabaseCore6.My.Resources.DatabaseResources.ReadingStationAttributesText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)

            Dim results = Connection.MyriadDatabase.ReadStationAttributes(If(stationId, -1), If(itemType, -1), If(attributeType, -1), True)
            If results IsNot Nothing Then
                If results.Count > 0 AndAlso Not Connection.ClientSupportsMultipleAttributes Then
                    results = results.Where(Function(r) r.AttributeType = AttributeTypeInfo.AttributesTypeEnum.AutoPlay).ToList()
                End If
                returnItems = New ObservableCollection(Of StationAttribute)(results)
            End If

        Catch ex As Exception
            Throw New RemoteException(ex)
        End Try

        Return returnItems
    End Function

    ''' <summary>
    ''' Reads up to numberItems log items after startSequence, then sanitises each item for this
    ''' client before returning.
    ''' </summary>
    Public Function ReadLogItemsFromCount(ByVal startSequence As LogItemSequence, ByVal numberItems As Integer, ByVal additionalInfo As LogItemAdditionalInfoEnum, ByVal additionalWhereSQL As String, Optional ByVal silentMode As Boolean = True) As LogItems
        Dim returnItems As LogItems = Nothing
        Try
            Connection.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.ReadingValueLogItemsAfterSequenceValueText, numberItems, startSequence.ToString), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
            returnItems = Connection.Log.ReadItems(startSequence, numberItems, additionalInfo, additionalWhereSQL, True)

            ' The default mode is RemoteLogEditor. It becomes OnAirStudioRemote only when a
            ' playout remote manager client is attached and acts as the on-air controller.
            Dim logResponseMode = RemoteEditEngine.SanitiseLogItemConnModeEnum.RemoteLogEditor
            If Connection?.PlayoutRemoteManagerClient IsNot Nothing AndAlso Connection.PlayoutRemoteManagerClient.IsOnAirController Then
                logResponseMode = RemoteEditEngine.SanitiseLogItemConnModeEnum.OnAirStudioRemote
            End If

            If returnItems IsNot Nothing Then
                For Each logItem In returnItems
                    ' Each item is sanitised in place using the chosen mode and the client's
                    ' multiple-attribute and time-stretching support.
                    RemoteEditEngine.SanitiseLogItem(logItem, Connection.Log, logResponseMode, Connection.ClientSupportsMultipleAttributes, Connection.ClientSupportsTimeStretching)
                Next
            End If
        Catch ex As Exception
            Throw New RemoteException(ex)
        End Try

        Return returnItems
    End Function

    ''' <summary>
    ''' Reads the hour-start item for the given sequence base from the connection's log.
    ''' </summary>
    Public Function ReadLogHourStartItemFromSequence(ByVal sequenceBase As Integer, Optional ByVal silentMode As Boolean = True) As ILog.HourStartItem
        Dim returnItems As ILog.HourStartItem = Nothing
        Try
            Connection.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.ReadingLogStartItemFromSequenceValueText, sequenceBase), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
            returnItems = Connection.Log.ReadHourStartItem(sequenceBase, True)
        Catch ex As Exception
            Throw New RemoteException(ex)
        End Try

        Return returnItems
    End Function

    ''' <summary>
    ''' Forwards to the connection's log, wrapping any failure in RemoteException.
    ''' </summary>
    Public Sub BeginBulkChange(Optional ByVal reason As LogBulkChangeManager.BulkChangeManagerReasonEnum = LogBulkChangeManager.BulkChangeManagerReasonEnum.None)
        Try
            Connection.Log.BeginBulkChange(reason)
        Catch ex As Exception
            Throw New RemoteException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Counterpart of BeginBulkChange, forwarded to the same log with the given reason.
    ''' </summary>
    Public Sub FinishBulkChange(Optional ByVal reason As LogBulkChangeManager.BulkChangeManagerReasonEnum = LogBulkChangeManager.BulkChangeManagerReasonEnum.None)
        Try
            Connection.Log.FinishBulkChange(reason)
        Catch ex As Exception
            Throw New RemoteException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads one media item with attributes resolved for Connection.AttributesStationId, then
    ''' sanitises it for the client's attribute support.
    ''' </summary>
    Public Function ReadMediaItem(ByVal mediaId As Integer, Optional ByVal additionalInfo As MediaItemAdditionalInfoEnum = MediaItemAdditionalInfoEnum.None, Optional ByVal silentMode As Boolean = False, Optional ByVal useReadCache As Boolean = True) As MediaItem
        Dim mediaItem As MediaItem = Nothing

        Try
            Connection.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.ReadMediaItemValueText, mediaId.ToInvariantString), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
            ' A request for None is widened to AllAttributesRequested, so callers get attributes
            ' unless they ask for a specific set.
            If additionalInfo = MediaItemAdditionalInfoEnum.None Then additionalInfo = MediaItemAdditionalInfoEnum.AllAttributesRequested
            mediaItem = Connection.MyriadDatabase.Media.ReadItem(mediaId, Connection.AttributesStationId, additionalInfo, useReadCache, True)
            RemoteEditEngine.SanitiseMediaItem(mediaItem, Connection.ClientSupportsMultipleAttributes)

        Catch ex As Exception
            Throw New RemoteException(ex)
        End Try

        Return mediaItem
    End Function

    ''' <summary>
    ''' Opens the database and attaches it to the connection, after closing any database already
    ''' open and checking the user's permission. On success it registers this server's location and,
    ''' for some client types, switches on replication information. It also subscribes to and
    ''' publishes log-invalidation messages when a messaging provider exists.
    ''' </summary>
    Public Async Function OpenDatabase(dbName As String) As Task(Of Boolean)
        Try
            Dim success As Boolean
            ' The name used comes from the engine's internal Myriad database. When that is missing
            ' or blank, ArgumentException is raised and wrapped by the outer Catch.
            dbName = RemoteEditEngine.Current?.InternalMyriadDatabase?.DatabaseName
            If String.IsNullOrWhiteSpace(dbName) Then Throw New ArgumentException(MyriadDatabaseCore6.My.Resources.RemoteResources.DatabaseNameNotSpecifiedText)

            With Connection
                .AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.OpeningDatabaseItemText, dbName), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)

                ' The previous database is closed first. If a later step fails, the connection is
                ' left with no database.
                If .MyriadDatabase IsNot Nothing Then
                    .MyriadDatabase.CloseDatabase()
                    .MyriadDatabase = Nothing
                End If

                If Not Connection.MyriadUser.MyriadPermissions.CanUserAccessDatabase(dbName) Then
                    ' This RemoteException is caught by the outer handler and wrapped in another
                    ' RemoteException.
                    Connection.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.UserDoesNotHavePermissionToOpenTheDatabaseValueText, dbName), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Essential)
                    Throw New RemoteException(New Exception(MyriadDatabaseCore6.My.Resources.DatabaseResources.UserDoesNotHavePermissionToAccessThisDatabaseErrorText))
                End If

                ' The new database is built on the connection's directory database and user. It is
                ' assigned to the connection only when opening succeeds; otherwise
                ' Connection.MyriadDatabase stays Nothing and the method returns False.
                Dim attemptedMyriadDatabase As MyriadDatabase = New MyriadDatabase(Nothing, My.Application.SharedSettings.FileLocations, Connection.DirectoryDatabase) With {.CurrentUser = Connection.MyriadUser}
                success = Await attemptedMyriadDatabase.OpenDatabaseAsync(dbName, My.Application.SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, New OpenDatabaseParams(True, True))

                If success Then
                    .MyriadDatabase = attemptedMyriadDatabase

                    ' The location is registered with the effective machine name, the remote
                    ' software type, the application version, the default "Remote" location name
                    ' and the profile name.
                    Dim result = Await .MyriadDatabase.RegisterLocationAsync(New RegisterLocationParams(AzureStorage.GetEffectiveMachineName, LocationInfo.SoftwareTypeEnum.GaldeLioMyriadRemote6, GetApplicationInformationalVersion(True), AzureStorage.GetDefaultLocationName("Remote"), My.Application.SharedSettings.ProfileName))

                    ' Any non-empty failure or exception message aborts the open. The database
                    ' assigned just above stays attached to the connection.
                    If result.FailOrExceptionMessage() > "" Then
                        Connection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.CouldNotRegisterLocationIntoDatabaseValueText, dbName, result.FailOrExceptionMessage()), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Essential)
                        Throw New RemoteException(New Exception(MyriadDatabaseCore6.My.Resources.DatabaseResources.CouldNotRegisterLocationIntoTheDatabaseErrorText))
                    End If

                    ' The id returned by registration becomes the database's LocationId.
                    .MyriadDatabase.LocationId = result.Result

                    ' For the editor, playlist manager and on-air studio clients,
                    ' StoreReplicationInformation is forced on. The settings are written and the
                    ' engine reloads and notifies only when the flag was off, so later opens don't
                    ' rewrite them.
                    Select Case .ClientApplicationType
                        Case ClientApplicationTypeEnum.MyriadRemoteEditor6, ClientApplicationTypeEnum.MyriadPlaylistManager6, ClientApplicationTypeEnum.MyriadRemoteOnAirStudio6
                            If Not .MyriadDatabase.DatabaseSettings.Remote.StoreReplicationInformation Then
                                .MyriadDatabase.DatabaseSettings.Remote.StoreReplicationInformation = True
                                Await DbCoreShared.WriteDatabaseSettingsAsync(Connection.MyriadDatabase, Nothing)

                                Await RemoteEditEngine.Current.TriggerDatabaseSettingsReloadAndNotifyAsync
                            End If
                    End Select

                    ' A single LogInvalidation topic is added to both the subscribe and publish
                    ' lists. This step runs only when the engine has a messaging provider.
                    If RemoteEditEngine.Current?.AzureMessagingProvider IsNot Nothing Then
                        Dim subSettings As New List(Of TopicStructure), pubSettings As New List(Of TopicStructure)

                        Dim logInvalidationTopic As New TopicStructure With {.Topic = TopicStructure.TopicEnum.LogInvalidation}
                        subSettings.Add(logInvalidationTopic)
                        pubSettings.Add(logInvalidationTopic)

                        Await RemoteEditEngine.Current?.AzureMessagingProvider.AddTopicAsync(subSettings, pubSettings)
                    End If
                End If
            End With

            Return success

        Catch ex As Exception
            Throw New RemoteException(ex)
        End Try
    End Function


    ''' <summary>
    ''' Reads the media item with all info, then asks the connection's smart info engine for its
    ''' information. An unknown id returns Nothing, and either kind of cancellation also returns
    ''' Nothing instead of an error. The log call sits outside the Try, so its failures are not
    ''' wrapped.
    ''' </summary>
    Public Async Function ReadSmartInfoForMediaItemAsync(mediaId As Integer, params As SmartInfoEngine.ReadSmartInfoParams) As Task(Of SmartInfo.SmartInfoItem)
        Connection.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.ReadingSmartInfoForMediaItemValueText, mediaId.ToInvariantString), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)

        Try
            Dim mediaItem = Connection.MyriadDatabase.Media.ReadItem(mediaId, 0, MediaItemAdditionalInfoEnum.AllInfoRequested, False, True)
            If mediaItem Is Nothing Then Return Nothing

            Return Await Connection.SmartInfoEngine.ReadMediaItemInfoAsync(mediaItem, params, Connection.SmartInfoEngine.DownloadItemInformation, True)

        Catch Tex As Threading.Tasks.TaskCanceledException
            Return Nothing
        Catch Ocx As OperationCanceledException
            Return Nothing
        Catch ex As Exception
            Throw New RemoteException(ex)
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as the media version, keyed by log reference and shown for
    ''' Connection.StationId. A missing log item or a cancellation returns Nothing.
    ''' </summary>
    Public Async Function ReadSmartInfoForLogItemAsync(logReference As Integer, params As SmartInfoEngine.ReadSmartInfoParams) As Task(Of SmartInfo.SmartInfoItem)
        With Connection : .AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.ReadingSmartInfoForLogItemValueText, logReference), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal) : End With

        Try
            Dim logItem = Connection.Log.ReadItem(logReference, LogItemAdditionalInfoEnum.AllInfoRequested)
            If logItem Is Nothing Then Return Nothing

            Return Await Connection.SmartInfoEngine.DisplayLogItemAsync(Connection.StationId, logItem, params, True, True)

        Catch Tex As Threading.Tasks.TaskCanceledException
            Return Nothing
        Catch Ocx As OperationCanceledException
            Return Nothing
        Catch ex As Exception
            Throw New RemoteException(ex)
        End Try
    End Function
    ''' <summary>
    ''' Async twin of ReadStationAttributesSync, with the same rules: null arguments become -1,
    ''' clients without multiple-attribute support get only AutoPlay attributes, and a Nothing
    ''' result stays Nothing.
    ''' </summary>
    Public Async Function ReadStationAttributesAsync(ByVal stationId As Integer?, ByVal itemType As MediaItemTypes?, ByVal attributeType As Integer?) As Task(Of ObservableCollection(Of StationAttribute))
        Dim returnItems As ObservableCollection(Of StationAttribute) = Nothing
        Try

            Connection.AddToLog(MyriadDatabaseCore6.My.Resources.DatabaseResources.ReadingStationAttributesText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)

            Dim results As List(Of StationAttribute) = Await Connection.MyriadDatabase.ReadStationAttributesAsync(If(stationId, -1), If(itemType, -1), If(attributeType, -1), True)
            If results IsNot Nothing Then
                If results.Count > 0 AndAlso Not Connection.ClientSupportsMultipleAttributes Then
                    results = results.Where(Function(r) r.AttributeType = AttributeTypeInfo.AttributesTypeEnum.AutoPlay).ToList()
                End If
                returnItems = New ObservableCollection(Of StationAttribute)(results)
            End If

        Catch ex As Exception
            Throw New RemoteException(ex)
        End Try

        Return returnItems
    End Function

    ''' <summary>
    ''' Returns the station's active attribute types. Clients without multiple-attribute support get
    ''' only the AutoPlay ones.
    ''' </summary>
    Public Async Function ReadActiveStationAttributesAsync(stationId As Integer) As Task(Of List(Of MyriadDatabaseBase.AttributeType))
        Try
            Connection.AddToLog(MyriadDatabaseCore6.My.Resources.DatabaseResources.ReadingActiveStationAttributesText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
            Dim attributes As List(Of MyriadDatabaseBase.AttributeType) = Await Connection.MyriadDatabase.ReadActiveStationAttributesAsync(stationId, True)

            If attributes IsNot Nothing AndAlso attributes.Count > 0 AndAlso Not Connection.ClientSupportsMultipleAttributes Then
                attributes = attributes.Where(Function(a) a.AttributeType = AttributeTypeInfo.AttributesTypeEnum.AutoPlay).ToList()
            End If

            Return attributes

        Catch ex As Exception
            Throw New RemoteException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Reads media items between the two ids and sanitises each one for the client's attribute
    ''' support.
    ''' </summary>
    Public Async Function ReadMediaItemsRangeAsync(firstMediaId As Integer, lastMediaId As Integer, populateMissingSequences As Boolean, stationId As Integer, attributesStationId As Integer, additionalInfo As MediaItemAdditionalInfoEnum, Optional extraInfo As MediaItemExtraInfoEnum = MediaItemExtraInfoEnum.None) As Task(Of MediaItems)
        Try
            Connection.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.ReadMediaItemsRangeFromValueToValueText, firstMediaId.ToInvariantString, lastMediaId.ToInvariantString), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
            ' AllAttributesRequested is always OR-ed in. A request for ExpiryDate alone becomes
            ' ExpiryDate plus all attributes.
            Dim mediaItems = Await Connection.MyriadDatabase.Media.ReadItemsRangeAsync(firstMediaId, lastMediaId, stationId, attributesStationId, populateMissingSequences, additionalInfo Or MediaItemAdditionalInfoEnum.AllAttributesRequested, extraInfo, True)

            If mediaItems IsNot Nothing Then
                For Each mediaItem In mediaItems
                    RemoteEditEngine.SanitiseMediaItem(mediaItem, Connection.ClientSupportsMultipleAttributes)
                Next
            End If

            Return mediaItems

        Catch ex As Exception
            Throw New RemoteException(ex)
        End Try
    End Function


    ''' <summary>
    ''' Searches media after applying the database's result limit and adjusting the requested info,
    ''' then sanitises every returned item for the client.
    ''' </summary>
    Public Async Function SearchMediaAsync(params As SearchMediaParams) As Task(Of Media.IMedia.SearchMediaResults)
        Try
            Dim searchLimit = Connection.MyriadDatabase.DatabaseSettings.Remote.LimitSearchResultsCount
            ' With a database limit of 500: a request for 0 or for 1000 becomes 500, a request for
            ' 200 stays 200, and Integer.MaxValue is left untouched. A database limit of 0 changes
            ' nothing.
            If searchLimit > 0 AndAlso params.LimitNumberOfResults <> Integer.MaxValue AndAlso (params.LimitNumberOfResults = 0 Or params.LimitNumberOfResults > searchLimit) Then
                params.LimitNumberOfResults = searchLimit
            End If

            Connection.AddToLog(MyriadDatabaseCore6.My.Resources.DatabaseResources.SearchingMediaText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
            params.SilentMode = True
            ' If neither AllAttributesRequested nor ExpiryDate is set, AllAttributesRequested is
            ' added. Clients without multiple-attribute support then have the LinkedItems bit
            ' cleared.
            If CBool(params.AdditionalInfo And (MediaItemAdditionalInfoEnum.AllAttributesRequested Or MediaItemAdditionalInfoEnum.ExpiryDate)) = False Then params.AdditionalInfo = params.AdditionalInfo Or MediaItemAdditionalInfoEnum.AllAttributesRequested
            If Not Connection.ClientSupportsMultipleAttributes Then params.AdditionalInfo = params.AdditionalInfo And (Not MediaItemAdditionalInfoEnum.LinkedItems)
            Dim searchResults = Await Connection.MyriadDatabase.Media.SearchMediaAsync(params)

            If searchResults?.Items IsNot Nothing Then
                For Each mediaItem In searchResults.Items
                    RemoteEditEngine.SanitiseMediaItem(mediaItem, Connection.ClientSupportsMultipleAttributes)
                Next
            End If

            Return searchResults

        Catch ex As Exception
            Throw New RemoteException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Looks up the media ids that share the given external reference. ignoreMediaId is passed
    ''' straight through to the media layer.
    ''' </summary>
    Public Async Function ReadMediaIdsByExternalReferenceAsync(externalReference As String, ignoreMediaId As Integer?) As Task(Of List(Of Integer))
        Try
            Connection.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.FindMediaIdsUsingExternalReferenceValueText, externalReference), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
            Return Await Connection.MyriadDatabase.Media.ReadMediaIdsByExternalReferenceAsync(externalReference, ignoreMediaId, True)

        Catch ex As Exception
            Throw New RemoteException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Sets a media item's external reference. The log line is written before the Try, so a logging
    ''' failure is not wrapped in RemoteException.
    ''' </summary>
    Public Async Function SetMediaItemExternalReferenceAsync(mediaId As Integer, externalReference As String) As Task(Of Boolean)
        Connection.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.SettingMediaItemsExternalReferenceToValueText, mediaId.ToInvariantString, externalReference), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
        Try
            Return Await Connection.MyriadDatabase.Media.SetItemExternalReferenceAsync(mediaId, externalReference, True)

        Catch ex As Exception
            Throw New RemoteException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Forwards to the media layer with no log entry and returns the suggested reference unchanged.
    ''' </summary>
    Public Async Function GetMediaItemSuggestedUniqueExternalReferenceAsync(item As MediaItem) As Task(Of String)
        Try
            Return Await Connection.MyriadDatabase.Media.GetSuggestedUniqueExternalReferenceAsync(item)

        Catch ex As Exception
            Throw New RemoteException(ex)
        End Try
    End Function

#End Region

End Class
