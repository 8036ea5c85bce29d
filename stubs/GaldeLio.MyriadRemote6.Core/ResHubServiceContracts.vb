' Stand-in for the maker's GaldeLio.MyriadRemote6.Core and GaldeLio.MyriadPlayoutCore6 libraries (not
' served by any registry): the remote edit hub's service contracts, each holding the members that
' part 005's hub (ConnectionSr) implements against it, with the signatures it implements them with.
' Declarations only.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.CoreClasses
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks
Imports GaldeLio.MyriadDatabaseCore6.Presets
Imports GaldeLio.MyriadDatabaseCore6.Reports
Imports GaldeLio.MyriadDatabaseCore6.Credentials
Imports GaldeLio.MyriadCore6.Splits
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IAnalysisSr
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IConnectionSr
        Function Login(userName As String, password As String) As Task(Of BooleanResult)
        Function LoginWithApplicationType(userName As String, password As String, appType As ClientApplicationTypeEnum) As Task(Of BooleanResult)
        Function LoginSoftwareAccount(userName As String, password As String, appType As ClientApplicationTypeEnum) As Task(Of BooleanResult)
        Function LoginWithOTPCode(userName As String, password As String, userCode As String, appType As ClientApplicationTypeEnum) As Task(Of MyriadCore6.Connections.RES.IConnectionBase.LoginWithOTPCodeResult)
        Function OpenDatabase(dbName As String) As Task(Of BooleanResult)
        Function CreateStationWithParams(params As MyriadDatabase.CreateStationParams) As Task(Of BooleanResult)
        Function DeleteStation(stationId As Integer) As Task(Of BooleanResult)
        Function GetTimeAsWords(time As DateTime) As StringResult
        Function OpenStation(stationId As Integer) As Task(Of BooleanResult)
        Function ApplicationGetCurrentTime() As Task(Of IConnectionSr.CurrentTimeResult)
        Function Logout() As VoidResult
        Function CloseOtherSession(sessionId As String) As BooleanResult
        Function Ping() As VoidResult
        Function ApplicationGetLocalTimeZoneInfo() As IConnectionSr.TimeZoneResult
        Function ApplicationGetVersion() As ObjectResult(Of ApplicationVersion)
        Function ReportClientVersion(clientSoftware As String, clientSoftwareVersion As String) As VoidResult
        Function ReportClientVersion(clientSoftware As String, clientSoftwareVersion As String, clientUserAgent As String) As VoidResult
        Function ReadEnabledRESFeatures() As ObjectResult(Of IConnectionSr.EnabledRESFeaturesInfo)
        Sub CloseStation()
        Function GetCurrentMyriadUser() As ObjectResult(Of MyriadUser)
    End Interface

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6

    Partial Public Interface ICredentialsSr
        Function ReadDatabaseCredentials(credentialType As CredentialTypeEnum, includeSecrets As Boolean) As Threading.Tasks.Task(Of ObjectResult(Of List(Of CredentialInfo)))
        Function DeleteCredential(reference As Integer) As Task(Of BooleanResult)
        Function WriteCredential(credential As Credential) As Task(Of IntegerResult)
        Function ReadCredentialInfo(reference As Integer) As Task(Of ObjectResult(Of CredentialInfo))
        Function OTPStartEnrol() As Threading.Tasks.Task(Of StringResult)
        Function ChangePassword(oldPassword As String, newPassword As String) As Task(Of BooleanResult)
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IDatabaseSr
        Function ReadFirstFeatureCapableStation(stationType As StationInfo.StationTypeEnum, capabilities As IDatabaseSr.FeatureCapableFlags) As Task(Of ObjectResult(Of StationInfo))
        Function ReadDatabases() As ObjectResult(Of List(Of DatabaseDescription))
        Function GetDatabaseDescription() As ObjectResult(Of DatabaseDescription)
        Sub CloseDatabase()
        Function GetDatabaseSettings() As ObjectResult(Of DatabaseSettings)
        Function ReadPresets(presetType As PresetTypeEnum) As Task(Of ObjectResult(Of List(Of PresetItem)))
        Function SavePreset(presetType As PresetTypeEnum, preset As PresetItem) As Task(Of BooleanResult)
        Function DeletePreset(presetType As PresetTypeEnum, presetName As String) As Task(Of BooleanResult)
        Function RunInitialDatabaseSetup(params As InitialDatabaseSetupParams) As Task(Of BooleanResult)
    End Interface

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Connections.RES

    Partial Public Interface IDirectorySr
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IFavouritesSr
        Function FavouritesGetCurrentSet() As Task(Of ObjectResult(Of FavouritesSet))
        Function FavouritesGetSetsList(setsType As MyriadDatabaseCore6.DbCoreShared.FavouritesTypeEnum) As Task(Of ObjectResult(Of FavouritesSetList))
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IImporterGroupsSr
    End Interface

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Connections.RES

    Partial Public Interface ILogSr
        Function LogReadDisplayItems(startSequence As LogItemSequence, endSequence As LogItemSequence) As Task(Of ObjectResult(Of ILog.ReadDisplayItemsResult))
        Function WriteNewLogItem(stationId As Integer, logItem As LogItem) As IntegerResult
        Function WriteNewLogItemWithParams(stationId As Integer, params As MyriadLog.WriteItemParams) As IntegerResult
        Function WriteLogItem(stationId As Integer, item As LogItem) As BooleanResult
        Function WriteLogItemWithParams(stationId As Integer, params As MyriadLog.WriteItemParams) As BooleanResult
        Function GetLogInsertSequenceBefore(stationId As Integer, itemSequence As LogItemSequence) As LogItemSequenceResult
        Function GetLogSequenceBetween(stationId As Integer, prevItemSequence As LogItemSequence, postItemSequence As LogItemSequence) As LogItemSequenceResult
        Function GetLogInsertSequenceAfter(stationId As Integer, itemSequence As LogItemSequence) As LogItemSequenceResult
        Function CopyLogItem(stationId As Integer, sourceReference As Integer, copyToBeforeSequence As LogItemSequence) As BooleanResult
        Function MoveLogItem(stationId As Integer, itemSequence As LogItemSequence, moveToBeforeSequence As LogItemSequence) As LogItemSequenceResult
        Function AddLogHour(params As AddLogHourParams) As Task(Of BooleanResult)
        Function ReadAvailableUserSessionLogs(username As String) As Task(Of ObjectResult(Of List(Of String)))
        Function ReadUserSessionLogItems(username As String, logName As String) As Task(Of ObjectResult(Of List(Of AppLogItemStruct)))
        Function ReadStationLogoImage(stationId As Integer) As ObjectResult(Of Byte())
        Function ReadLiveReadScripts() As ObjectResult(Of List(Of MyriadDatabaseBase.LiveReadScriptInfo))
        Function ReadLiveReadScript(reference As String) As ObjectResult(Of String)
        Function WriteLiveReadScript(reference As String, script As String) As StringResult
        Function DeleteLiveReadScript(reference As String) As BooleanResult
    End Interface

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Connections.RES

    Partial Public Interface IMediaSr
        Function ImportMediaImageFromStaging(filename As String, mediaId As Integer, imageNumber As Integer) As ObjectResult(Of MediaImage)
        Function RemoveMediaChangeNotification(notificationReference As Integer) As VoidResult
        Function ResolveActualMediaToPlay(item As MediaItem) As ObjectResult(Of ResolveActualMediaToPlayResults)
        Function ResolveActualMediaToPlay(item As MediaItem, validForDateTimeUtc As Date?) As ObjectResult(Of ResolveActualMediaToPlayResults)
        Function ResolveActualMediaToPlay(item As MediaItem, validForDateTimeUtc As Date?, randomGeneratorSeed As Integer) As ObjectResult(Of ResolveActualMediaToPlayResults)
        Function GetFileConversionProgress(requestGuid As String) As ObjectResult(Of ConversionProgress)
        Function RestoreArtistGroup(artistGroupId As Integer) As Task(Of BooleanResult)
        Function AddArtistToArtistGroup(artistGroupId As Integer, artistId As Integer, flags As MyriadMedia.WriteArtistGroupFlags) As Task(Of BooleanResult)
        Function ReadArtistExternalInfo(artistId As Integer) As Task(Of ObjectResult(Of List(Of ArtistExternalInfo)))
        Function WriteArtistExternalInfo(artistId As Integer, infoType As ArtistExternalInfo.ExternalInfoTypesEnum, info As String) As Task(Of BooleanResult)
        Function ReadAllArtistGroups(includeDeleted As Boolean, readMembers As Boolean) As Task(Of ObjectResult(Of List(Of ArtistGroupInfo)))
        Function WriteArtistGroup(info As ArtistGroupInfo, flags As MyriadMedia.WriteArtistGroupFlags) As Task(Of IntegerResult)
        Function DeleteArtistGroup(artistGroupId As Integer) As Task(Of BooleanResult)
        Function DeleteMediaPacket(packetReference As Integer) As Task(Of BooleanResult)
        Function ClearDeckItemPlayCount(stationId As Integer, mediaId As Integer, categoryNumber As Integer) As Task(Of BooleanResult)
        Function ReadAdvert(mediaId As Integer, stationId As Integer?, readMediaItem As Boolean) As Task(Of ObjectResult(Of Adverts.Advert))
        Function ReadAdverts(params As MyriadDatabaseCore6.Adverts.ReadAdvertsParams) As Task(Of ObjectResult(Of List(Of Adverts.Advert)))
        Function ReadSplitGroupRanges() As ObjectResult(Of List(Of SplitGroupRange))
        Function WriteSplitGroupRanges(ranges As List(Of SplitGroupRange)) As BooleanResult
        Function ReadMediaLocationLastModifiedUtc(mediaId As Integer) As ObjectResult(Of Date)
    End Interface

End Namespace



Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IOcpSr
        Function ReadOCPStationSettings(stationId As Integer) As Task(Of ObjectResult(Of OCPStationSettings))
        Function WriteOCPStationSettings(stationId As Integer, settings As OCPStationSettings) As Task(Of BooleanResult)
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IPlayHistorySr
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IReportsSr
        Function ReadSoftwareVersionSummaryReport() As Task(Of ObjectResult(Of List(Of ReportItem)))
    End Interface

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Connections.RES

    Partial Public Interface IScheduleSr
        Function GetClockSerialization(clock As Schedule.Clock) As StringResult
        Function GetClockFromSerialization(serialization As String) As ObjectResult(Of Schedule.Clock)
        Function DeleteClock(stationId As Integer, clockReference As Integer) As Task(Of BooleanResult)
        Function DeleteSchedulingPreset(stationId As Integer, presetName As String) As BooleanResult
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface ISecuritySr
        Function GetMFASettings() As MFASettingsResult
        Function GetAllRemotePreferences() As ObjectResult(Of RemotePreferences)
        Function GetRemotePreferenceString(key As String, defaultValue As String) As StringResult
        Function GetRemotePreferenceNumber(key As String, defaultValue As Double) As DoubleResult
        Function SetRemotePreferenceString(key As String, value As String) As BooleanResult
        Function SetRemotePreferenceNumber(key As String, value As Double) As BooleanResult
        Function DeleteRemotePreferenceString(key As String) As BooleanResult
        Function DeleteRemotePreferenceNumber(key As String) As BooleanResult
        Function ClearAllRemotePreferences() As BooleanResult
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface ISessionSr
        Function DisconnectSession(sessionId As String) As Task(Of BooleanResult)
        Function CreateStation(info As StationInfo) As Task(Of BooleanResult)
        Function GetSessions() As ObjectResult(Of List(Of SessionInformation))
        Function TrackEvent(eventName As String, props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double)) As VoidResult
        Function GetExampleTrackEventParams() As ObjectResult(Of Dictionary(Of String, String))
    End Interface

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6

    Partial Public Interface IStationSr
        Function GetStationSettings(stationId As Integer) As ObjectResult(Of StationSettings)
        Function GetNewStationConnection(connectionType As ConnectionTypeEnum) As ObjectResult(Of SettingsBase)
        Function GetAvailableMainLogStationExportSettings(stationId As Integer) As ObjectResult(Of List(Of StationExports.IStationExportSettings))
        Function GetAvailableAdvertLogStationExportSettings(stationId As Integer) As ObjectResult(Of List(Of StationExports.IStationExportSettings))
        Function GetNewStationExportSettings(exportType As StationExports.StationExportTypeEnum) As ObjectResult(Of StationExports.IStationExportSettings)
        Function GetStationAttribute(stationId As Integer, itemType As MediaItemTypes, attributeType As Integer, attributeNumber As Integer) As ObjectResult(Of StationAttribute)
        Function ReadStationAttributesSync(stationId As Integer?, itemType As MediaItemTypes?, attributeType As Integer?) As ObjectResult(Of List(Of StationAttribute))
        Function ReadStationAttributesLastModifiedDate() As DateTimeResult
        Function ReadAllStationCharacteristicStats(stationId As Integer, forceUpdateStats As Boolean) As ObjectResult(Of MyriadDatabase.StationAttributeStats)
        Function ReadItemCountUsingStationAttribute(stationId As Integer, itemType As MediaItemTypes, attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeNumber As Integer) As IntegerResult
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core.MyriadTasks

    Partial Public Interface ITasksSr
        Function RemoveAllFinishedTasks() As Task(Of BooleanResult)
        Function ReadAllMyriadTasks(params As MyriadTaskStorage.ReadAllTaskParams) As Task(Of ObjectResult(Of List(Of MyriadTaskInfo)))
        Function WriteMyriadTask(taskInfo As MyriadTaskInfo) As Task(Of IntegerResult)
        Function GetMyriadTaskStringReplacementTags(params As MyriadTaskStorage.GetTaskStringReplacementsParams) As ObjectResult(Of List(Of CoreClasses.HeaderWithReference))
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IVoiceTracksSr
        Function GetDefaultVoiceSettings(stationId As Integer, settings As MyriadDatabaseCore6.StationSettings.AiVoiceLinkSettingsClass, voiceReference As String) As Task(Of StringResult)
        Function ReadOrCreateVtPlaceholderSplitStationItems(stationId As Integer, vtLogItem As LogItem, insertBeforeLogItem As LogItem, splitStationId As Integer) As MyriadLog.ReadOrCreateVtPlaceholderResult
        Function GetAvailableAiVoiceLinkTags() As ObjectResult(Of MyriadLog.AvailableAiVoiceLinkTags)
        Function ReadAiVoiceReplacementWordsDictionary(stationId As Integer) As MyriadLog.AiVoiceReplacementWordsDictionaryResult
        Function WriteAiVoiceReplacementWordsDictionary(stationId As Integer, dictionary As List(Of AiVoiceReplacementWordPair)) As BooleanResult
        Function ReadAiVoiceLinkPhraseCollection(stationId As Integer) As ObjectResult(Of AiVoiceLinkPhrasesCollection)
        Function WriteAiVoiceLinkPhraseCollection(stationId As Integer, item As AiVoiceLinkPhrasesCollection) As BooleanResult
        Function WriteAiSystemPrompt(stationId As Integer, systemPrompt As MPDSystemPrompt) As BooleanResult
        Function GetAiVoiceLinkFromLogItem(item As LogItem) As ObjectResult(Of AiVoiceLinkItem)
        Function UpdateLogItemFromAiVoiceLink(logItem As LogItem, aiItem As AiVoiceLinkItem) As ObjectResult(Of LogItem)
    End Interface

End Namespace
