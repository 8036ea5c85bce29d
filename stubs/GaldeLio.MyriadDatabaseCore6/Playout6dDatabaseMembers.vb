' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library, which no registry serves: further
' database, media library, log, settings and Azure members that part 001 (the playout engine
' daemon) uses. No SQL Server or Azure is reached here: what callers write is kept in memory and
' read back, what nothing wrote reads as empty, and statistics go nowhere.
Imports System.Collections.Concurrent
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadDatabaseCore6

    Public Enum DatabasePlayoutModeEnum
        MyriadPlayout = 0
        OtherPlayout = 1
    End Enum

    Partial Public Class MyriadDatabaseBase

        Partial Public Class DatabaseSettingsClass
            Public Property LastSettingsSummarisedUtc As Date
            Public Property LastStationSettingsSummarisedUtc As Date
            Public Property SmartInfo As New SmartInfo.SmartInfoSettings

            Public Sub SetLastStationSettingsSummarisedDate()
                LastStationSettingsSummarisedUtc = Date.UtcNow
            End Sub
        End Class

        Partial Public Class MediaSettings
            Public Property AutoExtroRecordings As Boolean
            Public Property AutoExtroThresholddB As Single = -30
            Public Property DatabasePlayoutMode As DatabasePlayoutModeEnum = DatabasePlayoutModeEnum.MyriadPlayout
            Public Property PrimaryAudioFormat As New Multimedia6.AudioFormat
        End Class

    End Class

    ''' <summary>The play log of what has been played out; kept in memory here.</summary>
    Partial Public Class PlayLogStorage
        Public ReadOnly Property Items As New ConcurrentQueue(Of MyriadMediaEngineCore6.PlayLogItem)

        Public Function AddPlayLogAsync(item As MyriadMediaEngineCore6.PlayLogItem, silentMode As Boolean) As Task(Of Boolean)
            If item Is Nothing Then Return Task.FromResult(False)
            Items.Enqueue(item)
            Return Task.FromResult(True)
        End Function
    End Class

    ''' <summary>The schedule's item counts per station (none are stored here).</summary>
    Public Class ScheduleStorage
        Public ReadOnly Property StationsItemCounts As New Dictionary(Of Integer, Integer)

        Public Sub ReadStationsItemCounts(familyStationId As Integer, silentMode As Boolean)
            SyncLock StationsItemCounts
                If Not StationsItemCounts.ContainsKey(familyStationId) Then StationsItemCounts(familyStationId) = 0
            End SyncLock
        End Sub
    End Class

    Partial Public Class MyriadDatabase

        Private ReadOnly _ApiKeys As New ConcurrentDictionary(Of Integer, ApiKeyInformation)

        Private Shared ReadOnly _NamedPlayLogs As New ConcurrentDictionary(Of String, PlayLogStorage)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _OwnPlayLog As New PlayLogStorage

        ''' <summary>The database's play log: one per database name, shared by every instance opened on it (an unnamed instance keeps its own).</summary>
        Public ReadOnly Property PlayLog As PlayLogStorage
            Get
                Return NamedStore(_NamedPlayLogs, _OwnPlayLog, Function() New PlayLogStorage)
            End Get
        End Property

        ''' <summary>The API keys last written for the location, or Nothing.</summary>
        Public Function ReadApiKeysForLocation(locationId As Integer) As ApiKeyInformation
            Dim keys As ApiKeyInformation = Nothing
            _ApiKeys.TryGetValue(locationId, keys)
            Return keys
        End Function

        Public Function WriteApiKeysForLocationAsync(locationId As Integer, keys As ApiKeyInformation) As Task(Of BooleanResult)
            _ApiKeys(locationId) = keys
            Return Task.FromResult(New BooleanResult(True))
        End Function

        ''' <summary>A location's details: those it registered with, else only its id.</summary>
        Public Function ReadLocationInfoAsync(locationId As Integer, silentMode As Boolean) As Task(Of LocationInfo)
            Return Task.FromResult(If(ReadRegisteredLocationInfos.FirstOrDefault(Function(l) l.LocationId = locationId), New LocationInfo With {.LocationId = locationId}))
        End Function

        ''' <summary>The station's log shared by the programs of this machine (made on first request).</summary>
        Public Function GetSharedPlayoutLog(stationId As Integer, silentMode As Boolean) As MyriadLog
            Return SharedLogs.GetOrAdd(stationId, Function(id) New MyriadLog With {.StationId = id, .MyriadDatabase = Me})
        End Function

        Public Function SendStationStatisticsAsync(stationId As Integer, properties As Dictionary(Of String, String), silentMode As Boolean) As Task
            Return Task.CompletedTask
        End Function

        Public Function VerifyAllCloudStationsExistAsync(stationId As Integer, silentMode As Boolean) As Task(Of BooleanResult)
            Return Task.FromResult(New BooleanResult(True))
        End Function

    End Class

    Partial Public Class MyriadMedia

        Private ReadOnly _NextToPlay As New ConcurrentDictionary(Of Integer, Integer)
        Private ReadOnly _History As New ConcurrentQueue(Of String)

        ''' <summary>The first free media id in the user's personal range: no ranges are stored here, so none (0).</summary>
        Public Function FindFirstAvailablePersonalMediaId(user As MyriadUser, checkInUse As Boolean) As Integer
            Return 0
        End Function

        Public Sub LogActionToHistory(eventId As Integer, mediaId As Integer, detail1 As String, detail2 As String, status As GaldeLio.Directory6.DirectoryEventStatusEnum)
            _History.Enqueue($"{eventId}:{mediaId}:{detail1}:{detail2}:{status}")
        End Sub

        Public Function ReadNumberOfMediaItemsAsync() As Task(Of IntegerResult)
            Return Task.FromResult(New IntegerResult(_Items.Count))
        End Function

        Public Function WriteMediaListItemNextToPlayAsync(mediaId As Integer, index As Integer) As Task(Of BooleanResult)
            _NextToPlay(mediaId) = index
            Return Task.FromResult(New BooleanResult(True))
        End Function
    End Class

    ''' <summary>A user's preferences (the defaults: none are stored here).</summary>
    Partial Public Class UserPreferences

        Public Class PlayersPreferences
            Public Property PreventRunningMediaBeingClosed As Boolean
        End Class

        Public Class RecordersPreferences
            Public Property UseLevelTrigger As Boolean
            Public Property LevelTriggerPercent As Integer
        End Class

        Public Property Players As New PlayersPreferences
        Public Property Recorders As New RecordersPreferences

        Public Sub SavePreferences(silentMode As Boolean)
        End Sub

        Public Sub SendPreferenceMetrics()
        End Sub

    End Class

    Partial Public Class MyriadUser
        Public Property Preferences As New UserPreferences
    End Class

    Partial Public Class OpenDatabaseParams
        Public Property LogDelaysToConsole As Boolean
        Public Property WaitForDatabaseUpgradeCompleted As Boolean
    End Class

    Partial Public Class RegisterLocationParams
        Public Property OverrideIPAddresses As List(Of String)
    End Class

    Partial Public Class SharedSettings
        Partial Public Class FileLocationsClass
            Public Property IsLocalCacheEnabled As Boolean
        End Class
    End Class

    Partial Public Class StationSettings
        Public Sub SendStationSettingsMetrics(properties As Dictionary(Of String, String))
        End Sub
    End Class

    Partial Public Class OnAirControl
        Public Property Status As StatusEnum = StatusEnum.NotController
        Public Property TakeAtLogStart As Boolean
    End Class

    Partial Public Class LogItemSequence

        ''' <summary>The hour of the log a time falls in, as yyyyMMddHH (UTC).</summary>
        Public Property SequenceBase As Long
        Public Property Sequence As Integer

        Public Sub New()
        End Sub

        Public Sub New(sequenceBase As Long, sequence As Integer)
            Me.SequenceBase = sequenceBase
            Me.Sequence = sequence
        End Sub

        Public Shared Function GetSequenceBaseFromUtcDateTime(dateUtc As Date) As Long
            Return CLng(dateUtc.ToString("yyyyMMddHH", Globalization.CultureInfo.InvariantCulture))
        End Function

    End Class

    Partial Public Class MyriadLog

        ''' <summary>The sequence of the log's first item that starts at or after the time (each hour's items timed from the hour's start); an empty sequence when none does.</summary>
        Public Function ReadFirstItemSequenceAfterTime(dateUtc As Date) As LogItemSequence
            For Each hourGroup In ItemsInOrder().GroupBy(Function(i) i.ItemSequence.SequenceBase).Where(Function(h) h.Key >= LogItemSequence.GetSequenceBaseFromUtcDateTime(dateUtc))
                SetEstimatedTimes(hourGroup, LogItemSequence.GetUtcDateTimeFromSequenceBase(hourGroup.Key))
                Dim first = hourGroup.FirstOrDefault(Function(i) i.EstimatedStartDateTimeUtc >= dateUtc)
                If first IsNot Nothing Then Return first.ItemSequence
            Next
            Return New LogItemSequence()
        End Function

    End Class

    Partial Public Class DbCoreShared

        ''' <summary>Copies the report templates that come with the program into the shared data folder (none come with it here).</summary>
        Public Shared Sub CopyReportTemplates(info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo, fileLocations As SharedSettings.FileLocationsClass, overwrite As Boolean, silentMode As Boolean)
        End Sub

        ''' <summary>Finds where an item's audio is; without a media store here, the location it has stands.</summary>
        Public Shared Function ResolveMediaItemLocationAsync(item As MyriadMediaEngineCore6.MediaItem, directoryDatabase As GaldeLio.Directory6.DirectoryDatabase) As Task
            Return Task.CompletedTask
        End Function

        Public Shared Function WriteStationConnectionsAsync(database As MyriadDatabase, connection As Object, stationId As Integer, connections As List(Of Stations.Settings.Connections.SettingsBase)) As Task(Of BooleanResult)
            Return Task.FromResult(New BooleanResult(True))
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Stations

    Partial Public Class StationEnablerCodeInfo
        Public Property StationName As String = ""
        Public Property SplitBreaks As Integer
        Public Property SplitGroups As Integer
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Notifications

    Partial Public Class Manager
        Public Shared Function GetNotificationParams(type As NotificationTypeEnum, values As String()) As NotificationParams
            Return New NotificationParams With {.NotificationType = type, .Title = String.Join(" ", If(values, {}))}
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.SmartInfo

    ''' <summary>The database's SmartInfo (weather, traffic ...) settings.</summary>
    Public Class SmartInfoSettings
        Public Property Enabled As Boolean
    End Class

    Partial Public Class SmartInfoEngines

        Public ReadOnly Property MyriadDatabase As MyriadDatabase
        Public ReadOnly Property Settings As SmartInfoSettings
        Public ReadOnly Property ForceEnable As Boolean

        Public Sub New()
        End Sub

        Public Sub New(database As MyriadDatabase, settings As SmartInfoSettings, forceEnable As Boolean)
            _MyriadDatabase = database
            _Settings = settings
            _ForceEnable = forceEnable
        End Sub

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.AzureMethods

    Partial Public Class AzureStorage

        Partial Public Class AzureSettings
            Public Property BRApiKey As String = ""
            Public Property DatabasesLocationBypassed As Boolean
            Public Property OCPSettings As String = ""
            Public Property PlayoutAPIKeys As ApiKeyInformation
            Public Property StationCallSign As String = ""
            Public Property StationTagLine As String = ""
        End Class

        Public Shared ReadOnly Property StationId As Integer
        Public Shared ReadOnly Property StationSetKey As String = ""

        ''' <summary>A secret of the station's own vault: none, since nothing has been read from Azure.</summary>
        Public Shared Function ReadStationSecretAsync(secretName As String) As Task(Of StringResult)
            Return Task.FromResult(New StringResult(CStr(Nothing)))
        End Function

    End Class

    ''' <summary>The media engine settings a cloud station keeps as a vault secret (JSON).</summary>
    Public Class AzureMediaEngineSettings
        Public Property engineType As MyriadMediaEngineCore6.MediaEngine.PlayerTypeEnum
        Public Property remoteEngineAddress As String = ""
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadMedia
        Partial Public Class MyriadMediaActionEventArgs
            Implements GaldeLio.MyriadCore6.ServiceMessaging.MessageableEventArgsBase
            Private Property MessageIsReceived As Boolean Implements GaldeLio.MyriadCore6.ServiceMessaging.MessageableEventArgsBase.IsReceivedMessage
                Get
                    Return IsReceivedMessage
                End Get
                Set(value As Boolean)
                    IsReceivedMessage = value
                End Set
            End Property
        End Class
    End Class

    Partial Public Interface ILog
        Partial Class LogItemChangedEventArgs
            Implements GaldeLio.MyriadCore6.ServiceMessaging.MessageableEventArgsBase
            Public Property IsReceivedMessage As Boolean Implements GaldeLio.MyriadCore6.ServiceMessaging.MessageableEventArgsBase.IsReceivedMessage
        End Class
    End Interface

    Partial Public Class LogItemSequence
        Public Property Reference As Integer
    End Class

    ''' <summary>The stations table's station kinds.</summary>
    Public NotInheritable Class StationsTable
        Public Enum StationTypeEnum
            Normal = 0
            LocalMedia = 1
        End Enum
    End Class

    ''' <summary>The security log's event ids.</summary>
    Public NotInheritable Class SecurityLogging
        Public Enum MediaWallEventIdsEnum
            None = 0
            AddNewAudioFile = 1
        End Enum
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Messaging

    ''' <summary>Tells other programs that a log item's content has changed.</summary>
    Public Class LogItemChangedMessage
        Inherits GaldeLio.MyriadCore6.ServiceMessaging.ServiceMessageBase
        Public Property e As ILog.LogItemChangedEventArgs
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadDatabaseBase
        Partial Public Class MediaSettings
            Public Property PeakFilesCreateWhileRecording As Boolean
        End Class
    End Class

    Partial Public Class MyriadMedia

        ''' <summary>Media ids run from 1 to 999999.</summary>
        Public Function IsMediaIdValid(mediaId As Integer) As Boolean
            Return mediaId >= 1 AndAlso mediaId <= 999999
        End Function

        ''' <summary>The ids in the range that hold an item: those written here.</summary>
        Public Function ReadIdsInUse(firstId As Integer, lastId As Integer, includeDeleted As Boolean, silentMode As Boolean) As List(Of Integer)
            Return _Items.Keys.Where(Function(id) id >= firstId AndAlso id <= lastId).OrderBy(Function(id) id).ToList
        End Function

        ''' <summary>The audio file of an item: its id, six digits, with the format's extension, in the temporary folder (no media store here).</summary>
        Public Function GetItemFilename(mediaId As Integer, formatType As Integer) As String
            Return IO.Path.Combine(IO.Path.GetTempPath(), mediaId.ToString("000000") & ".wav")
        End Function

    End Class

    Partial Public Class DbCoreShared
        ''' <summary>Whether the user may edit the item: its id lies in one of the user's media write ranges.</summary>
        Public Shared Function CanEditMediaItem(mediaId As Integer, user As MyriadUser) As Boolean
            Return If(user?.MyriadPermissions?.MediaItems.WriteRanges.Any(Function(r) MyriadMedia.IsMediaIdInRange(mediaId, r.StartMediaId, r.EndMediaId)), False)
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadDatabaseBase
        Partial Public Class DatabaseSettingsClass

            ''' <summary>The database's command processor settings.</summary>
            Public Class CommandsSettings
                ''' <summary>Whether EXTERNAL Open commands may start programs (off unless set).</summary>
                Public Property ExternalCommandsEnabled As Boolean
            End Class

            Public Property Commands As New CommandsSettings

        End Class
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>How a log item chains to the next (what starts it).</summary>
    Public Enum LogItemChainTypeEnum
        Manual = 0
        Automatic = 1
        Segue = 2
        XXX = -1
        ItemChainType_Primary = 3
        ItemChainType_AutoStart = 4
        [Stop] = Manual
        Auto = Automatic
    End Enum

    Partial Public Class DbCoreShared
        ''' <summary>Whose favourites sets are meant.</summary>
        Public Enum FavouritesTypeEnum
            Station = 0
            User = 1
            [Shared] = 4
            PersonalSets = 3
            SharedSets = 4
            NetworkSets = 5
            Network = NetworkSets
            Personal = PersonalSets
            MediaItem = 6
            PersonalSet = PersonalSets
            SharedSet = SharedSets
            [Global] = SharedSets
        End Enum
    End Class

    ''' <summary>A user's favourites preferences.</summary>
    Public Class FavouritesPreferences
        Public Enum PlayModeEnum
            Play = 0
            Cue = 1
        End Enum
        Public Property PlayMode As PlayModeEnum
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class LogItem
        ''' <summary>Adds an artist to the item.</summary>
        Public Sub AddArtist(artistId As Integer, artistName As String)
            Artists.Add(New MyriadMediaEngineCore6.ArtistInfo With {.ArtistId = artistId, .ArtistName = If(artistName, "")})
        End Sub
    End Class

    Partial Public Class MyriadLog

        ''' <summary>A new log item for the media item; the media library is not read here, so it carries the id only.</summary>
        Public Function GetNewLogItemFromMediaId(mediaId As Integer) As LogItem
            If mediaId <= 0 Then Return Nothing
            Return New LogItem With {.MediaId = mediaId, .ItemTitle = ""}
        End Function

        ''' <summary>The station's billboard (now-playing) file; no billboard file is set for a station here, so nothing is written.</summary>
        Public Function WriteBillboardFileAsync(items As List(Of LogItem)) As Task
            Return Task.CompletedTask
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadMedia

        ''' <summary>What a transport-file (zip) import takes.</summary>
        Public Class ImportTransportFileParams
            Public Property OverwriteExisting As Boolean
        End Class

        ''' <summary>Imports a transport file (a zip of an item and its audio); the maker's transport format is not read here, so it fails with that reason.</summary>
        Public Function ImportTransportFileAsync(mediaId As Integer, fileName As String, params As ImportTransportFileParams, silentMode As Boolean) As Task(Of ImportMediaFileResult)
            If Not IO.File.Exists(fileName) Then Return Task.FromResult(New ImportMediaFileResult With {.Success = False, .FailureReason = $"{fileName} not found"})
            Return Task.FromResult(New ImportMediaFileResult With {.Success = False, .FailureReason = "Transport files cannot be read here"})
        End Function

        ''' <summary>Copies an item to another id (kept in memory); False when the source is missing or the target taken.</summary>
        Public Function CopyItemAsync(fromId As Integer, toId As Integer, params As Object, silentMode As Boolean) As Task(Of Boolean)
            Dim source = ReadItem(fromId, True)
            If source Is Nothing OrElse ReadItem(toId, True) IsNot Nothing Then Return Task.FromResult(False)
            Dim copy = DirectCast(source.MemberwiseCopy(), MediaItem)
            copy.MediaId = toId
            Return Task.FromResult(WriteItem(copy, MediaItemAdditionalInfoEnum.None, WriteMediaItemFlags.None))
        End Function

    End Class

End Namespace
