' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' media library client that part 009 (the news library) imports captured audio into and reads
' story audio from. No Myriad database runs here: what callers write or import is kept in memory
' and read back, each read a copy (an imported file becomes the item's audio file, MediaItem.AudioPath; a deleted item is
' kept as a previous version, ResLogRestMedia.vb); what nothing wrote reads as empty.
Imports System.Collections.Concurrent
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadMedia

        <Flags>
        Public Enum WriteMediaItemFlags
            None = 0
            SuppressAudit = 1
            DoNotUpdateDateModified = 2
            NoTransaction = 4
            DefaultButRaiseEventsAndTouchMedia = 8
            NoSplitPlaybackReload = 1024
            SuppressOverwriteMessage = 2048
            LevelsOnly = 4096
            [Default] = 0
            DoUpdate=0
            DoNotSendSMChangedMessage=8192
            DontLogEditing=16384
            UpdateAllExceptMetadata=32768
        End Enum

        Public Class ImportMediaFileParams

            <Flags>
            Public Enum ImportFlags
                None = 0
                AsInsert = 1
                ToPreview = 2
                ToTop = 4
                AutoTopFiles = 8
                AutoGenerateAudioBins = 16
                DisableDuplicateChecking = 32
                BackupOldEdits=64
                BackupOldMasters=128
                DeleteSourceAfter=256
                ForRemoteTransfer=512
                ForceDownmixStereo=1024
                ImportAudioAndAnalyse=2048
                ImportMedia=4096
                LeaveSourceFile=8192
                MoveFile=16384
                Overwrite=32768
                PeaksFile=65536
                PurgeRelatedImportFiles=131072
                UpdateExisting=262144
                DoCompression=524288
            End Enum

            Public Property Flags As ImportFlags
            Public Property Progress As GaldeLio.Common6.ProgressClass
            Public Property Settings As New ImportSettings

        End Class

        Public Class ImportSettings
            Public Property ForceGenerateRemotePreviews As Boolean
            Public Property ForceExternalReference As String
            Public Property ForceItemTitle As String
            Public Property IgnoreSourceItemAttributes As Boolean
            Public Property ForceAttributes As New List(Of StationAttribute)

            Public Sub AddForceAttribute(attribute As StationAttribute)
                ForceAttributes.Add(attribute)
            End Sub
        End Class

        Public Class ImportMediaFileResult
            Public Property Success As Boolean
            Public Property FailureReason As String = ""
            Public Property MediaItem As MediaItem
        End Class

        Private ReadOnly _Items As New ConcurrentDictionary(Of Integer, MediaItem)

        Public Shared Function IsMediaIdInRange(mediaId As Integer, rangeStart As Integer, rangeEnd As Integer) As Boolean
            Return mediaId >= rangeStart AndAlso mediaId <= rangeEnd
        End Function

        ''' <summary>Removes the story-media link rows of a media item (a SQL Server call; nothing to remove here).</summary>
        Public Shared Function DeleteNewsStoryMediaAttachmentFromDatabaseAsync(connectionString As String, mediaId As Integer) As Task(Of GaldeLio.Common6.BooleanResult)
            Return Task.FromResult(New GaldeLio.Common6.BooleanResult(True))
        End Function

        ''' <summary>The database's media ranges, as WriteMediaRanges kept them.</summary>
        Public Function ReadMediaRanges() As List(Of MediaRange)
            Return ReadMediaRangesAsync().Result
        End Function

        ''' <summary>A copy of the stored item, as a database read gives each caller its own (Nothing when there is none).</summary>
        Public Function ReadItem(mediaId As Integer, silentMode As Boolean) As MediaItem
            Return GaldeLio.Common6.CloneObject.CloneEx(StoredItem(mediaId))
        End Function

        ''' <summary>The item the store holds, which the store's own writes change (Nothing when there is none).</summary>
        Friend Function StoredItem(mediaId As Integer) As MediaItem
            Dim item As MediaItem = Nothing
            Return If(_Items.TryGetValue(mediaId, item), item, Nothing)
        End Function

        Public Function ReadItem(mediaId As Integer, stationReference As Integer, info As MediaItemAdditionalInfoEnum, includeDeleted As Boolean, silentMode As Boolean) As MediaItem
            Return ReadItem(mediaId, silentMode)
        End Function

        Public Function ReadEntireItem(mediaId As Integer, adoptConnection As Boolean) As MediaItem
            Return ReadItem(mediaId, True)
        End Function

        Public Function ReadItemsAsync(mediaIds As IEnumerable(Of Integer), stationReference As Integer, includeDeleted As Boolean, info As MediaItemAdditionalInfoEnum) As Task(Of MediaItemsResult)
            Dim found As New MediaItems
            found.AddRange(mediaIds.Select(Function(id) ReadItem(id, True)).Where(Function(i) i IsNot Nothing))
            Return Task.FromResult(New MediaItemsResult(found))
        End Function

        ''' <summary>The item's file: its audio file when the item has one ("" otherwise); the store keeps one file an item.</summary>
        Public Function ReadItemLocation(mediaId As Integer, locationType As DataLocations.LocationTypeEnum, silentMode As Boolean) As String
            Dim audio = ReadItem(mediaId, silentMode)?.AudioPath
            Return If(audio IsNot Nothing AndAlso IO.File.Exists(audio), audio, "")
        End Function

        ''' <summary>The first id at or after startId that holds no item.</summary>
        Public Function ReadFirstAvailableId(startId As Integer, silentMode As Boolean) As Integer
            Dim id = Math.Max(startId, 1)
            While _Items.ContainsKey(id)
                id += 1
            End While
            Return id
        End Function

        Public Function WriteItem(item As MediaItem, info As MediaItemAdditionalInfoEnum, flags As WriteMediaItemFlags) As Boolean
            If item Is Nothing Then Return False
            ' The database stamps the item's change as it writes it (the item's date in local time, the modified-since lists' in UTC).
            item.LastModifiedDateTime = Date.Now
            _Items(item.MediaId) = item
            Touch(item.MediaId)
            Return True
        End Function

        Public Function MoveItemAsync(fromId As Integer, toId As Integer, params As Object, silentMode As Boolean) As Task(Of Boolean)
            Dim item As MediaItem = Nothing
            If _Items.ContainsKey(toId) OrElse Not _Items.TryRemove(fromId, item) Then Return Task.FromResult(False)
            item.MediaId = toId
            _Items(toId) = item
            Return Task.FromResult(True)
        End Function

        ''' <summary>Removes the item, keeping it with the time of its deletion as a previous version of its id.</summary>
        Public Function DeleteItemAsync(mediaId As Integer, progress As Object, silentMode As Boolean) As Task(Of Boolean)
            Dim removed As MediaItem = Nothing
            If Not _Items.TryRemove(mediaId, removed) Then Return Task.FromResult(False)
            removed.DeleteDateTime = Date.Now
            SyncLock _PreviousVersions
                _PreviousVersions.Add(removed)
            End SyncLock
            Return Task.FromResult(True)
        End Function

        Public Async Function DeleteItemAsync(mediaId As Integer, progress As Object, params As Media.DeleteItemParams) As Task(Of GaldeLio.Common6.BooleanResult)
            Return New GaldeLio.Common6.BooleanResult(Await DeleteItemAsync(mediaId, progress, True))
        End Function

        ''' <summary>Records an imported file as the media item with this id, the file moved (MoveFile) or copied to the item's audio file, its location (no audio is converted here).</summary>
        Public Function ImportMediaFileAsync(mediaId As Integer, fileName As String, params As ImportMediaFileParams, adoptConnection As Boolean) As Task(Of ImportMediaFileResult)
            If Not IO.File.Exists(fileName) Then
                Return Task.FromResult(New ImportMediaFileResult With {.Success = False, .FailureReason = $"{fileName} not found"})
            End If
            Dim item As New MediaItem With {
                .MediaId = mediaId,
                .ItemTitle = If(params?.Settings?.ForceItemTitle, If(params?.Settings?.ForceExternalReference, IO.Path.GetFileNameWithoutExtension(fileName))),
                .OriginalMediaLocation = fileName}
            If params?.Settings?.ForceItemType IsNot Nothing Then item.ItemType = CType(params.Settings.ForceItemType.Value, MyriadItemTypes)
            If Not String.Equals(IO.Path.GetFullPath(fileName), IO.Path.GetFullPath(item.AudioPath), StringComparison.OrdinalIgnoreCase) Then
                IO.File.Copy(fileName, item.AudioPath, True)
                If params IsNot Nothing AndAlso params.Flags.HasFlag(ImportMediaFileParams.ImportFlags.MoveFile) Then IO.File.Delete(fileName)
            End If
            item.MediaLocation = item.AudioPath
            _Items(mediaId) = item
            Return Task.FromResult(New ImportMediaFileResult With {.Success = True, .MediaItem = item})
        End Function

        ''' <summary>Copies of the stored items that match, as a read gives them.</summary>
        Public Function SearchMediaAsync(params As SearchMediaParams) As Task(Of GaldeLio.MyriadDatabaseCore6.Media.IMedia.SearchMediaResults)
            Dim items = _Items.Values.Where(Function(i) Not params.SearchItemTitle OrElse String.Equals(i.ItemTitle, params.ItemTitle, StringComparison.OrdinalIgnoreCase)).Where(AddressOf params.Matches).OrderBy(Function(i) i.MediaId).ToList
            If params.LimitNumberOfResults > 0 Then items = items.Take(params.LimitNumberOfResults).ToList
            Dim result As New GaldeLio.MyriadDatabaseCore6.Media.IMedia.SearchMediaResults
            result.Items.AddRange(items.Select(Function(i) GaldeLio.Common6.CloneObject.CloneEx(i)))
            Return Task.FromResult(result)
        End Function

    End Class

    Partial Public Class SearchMediaParams
        Public Property AdvancedMode As Boolean
        Public Property ItemTitle As String = ""
        Public Property SearchItemTitle As Boolean
    End Class


    ''' <summary>An attribute value a station defines (for example a media category).</summary>
    Public Class StationAttribute
        Public Property Reference As Integer
        Public Property ExternalReference As String = ""
        Public Property AttributeType As AttributeTypeInfo.AttributesTypeEnum
        Public Property Description As String = ""
    End Class

    Partial Public Class MyriadDatabase

        ''' <summary>Station attribute lists by station, as written.</summary>
        Public ReadOnly Property StationsAttributes As Dictionary(Of Integer, List(Of StationAttribute))
            Get
                Return ReadStoredStationAttributes(-1, -1, -1).GroupBy(Function(a) a.StationId).ToDictionary(Function(g) g.Key, Function(g) g.ToList())
            End Get
        End Property

        ''' <summary>The database's notifications (those of every instance opened on its name).</summary>
        Public ReadOnly Property NotificationManager As Notifications.NotificationManager
            Get
                Return StationData.Notifications
            End Get
        End Property

    End Class

    Partial Public Class MyriadDatabaseBase

        Partial Public Class MediaSettings
            Public Property ImportAudioAutoTop As Boolean
        End Class

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Media

    Public Class DeleteItemParams
        Public Sub New()
        End Sub
        Public Sub New(flags As MyriadMedia.WriteMediaItemFlags)
            Me.Flags = flags
        End Sub
        Public Property Flags As MyriadMedia.WriteMediaItemFlags
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Notifications

    Public Enum NotificationTypeEnum
        None = 0
        ImportantStoryNotification = 1
        FlashStoryNotification = 2
        LicenseExpiryUpdate
        StationCrashed_Playout
        StationRestarted_Playout
    End Enum

    Public Class NotificationParams
        Public Property NotificationType As NotificationTypeEnum
        Public Property Title As String = ""
        Public Property LongText As String = ""
    End Class

    Public Class Manager
        Public Shared Function GetNotificationParams(type As NotificationTypeEnum, title As String) As NotificationParams
            Return New NotificationParams With {.NotificationType = type, .Title = title}
        End Function
    End Class

    ''' <summary>Sends notifications to users (the notification service does not run here: sent ones are kept).</summary>
    Public Class NotificationManager
        Public ReadOnly Property Sent As New ConcurrentQueue(Of NotificationParams)

        Public Function TriggerNotificationAsync(type As NotificationTypeEnum, recipients As Object, params As NotificationParams) As Task(Of Boolean)
            Sent.Enqueue(params)
            Return Task.FromResult(True)
        End Function
    End Class

End Namespace
