' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' members part 005's start path (engine, Azure settings, scheduling messages and tasks) and hub core
' (permissions, enabler codes, log writes, voice-track placeholders) call. SQL Server and Azure cannot
' be reached here: writes go to the in-memory station log, Azure settings hold
' only what is set (scheduling tasks are in Res005ScheduleTasks.vb), the task manager's tasks are held
' in memory (a reload keeps them), and enabler codes carry no features.
Imports System.Collections.Concurrent
Imports System.Security.Claims
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadDatabaseCore6

    Public Enum DatabaseSubTypeEnum
        Standard = 0
        SMT = 1
    End Enum

    ''' <summary>A media range's normalisation settings.</summary>
    Public Class MediaRange
        Public Property StartId As Integer
        Public Property EndId As Integer
        Public Property Settings As New MediaRangeSettings

        Public Class MediaRangeSettings
            Public Property Normalisation As NormalisationSettings
        End Class

        Public Class NormalisationSettings
            Public Property Mode As Integer
            Public Property LeveldB As Single
        End Class
    End Class

    ''' <summary>An item type's settings for a station.</summary>
    Public Class MyriadItemTypeDetailsClass
        Public Property ItemType As MyriadItemTypes
        Public Property Caption As String = ""
    End Class

    Partial Public Class StationSettings

        Public Property MyriadItemTypeDetails As New List(Of MyriadItemTypeDetailsClass)

        Public Function GetMyriadItemTypeDetails(itemType As MyriadItemTypes) As MyriadItemTypeDetailsClass
            Return MyriadItemTypeDetails.FirstOrDefault(Function(d) d.ItemType = itemType)
        End Function

    End Class

    Partial Public Class MyriadPermissions
        Public Property General As New GeneralPermissions
        Public Property Log As New LogPermissions
        Public Property News As New NewsPermissions
        Public Property MediaItems As New MediaItemsPermissions

        ''' <summary>The databases and stations the user may open (none listed: every one).</summary>
        Public Property AllowedDatabases As New List(Of String)
        Public Property AllowedStations As New List(Of Integer)

        Public Function CanUserAccessDatabase(databaseName As String) As Boolean
            Return AllowedDatabases.Count = 0 OrElse AllowedDatabases.Contains(databaseName, StringComparer.OrdinalIgnoreCase)
        End Function

        Public Function CanUserAccessStation(databaseName As String, stationId As Integer) As Boolean
            Return CanUserAccessDatabase(databaseName) AndAlso (AllowedStations.Count = 0 OrElse AllowedStations.Contains(stationId))
        End Function

        Public Class GeneralPermissions
            Public Property CanEditDatabaseSettings As Boolean
            Public Property CanEditApplicationSettings As Boolean
            Public Property CanEditScheduleClocks As Boolean
            Public Property CanSetMediaItemScheduling As Boolean
            Public Property CanEditStationAttributes As Boolean
            Public Property CanEditLiveReadScripts As Boolean
            Public Property CanAccessRemotely As Boolean
            Public Property CanUsePlayoutRemote As Boolean
            Public Property CanUseMyriadAnywhereLive As Boolean
            Public Property MyriadAnywhereLiveRole As Integer
        End Class

        Public Class LogPermissions
            Public Property CanMassEditLogRemotely As Boolean
            Public Property CanMassEditLog As Boolean
            Public Property CanEditOnAirHourAnywhere As Boolean
            Public Property CanLockUnlockItems As Boolean
        End Class

        Public Class NewsPermissions
            Public Property CanEditStories As Boolean
            Public Property CanApproveStories As Boolean
            Public Property CanUseMyriadNews As Boolean
        End Class

        Public Class MediaItemsPermissions
            Public Property PersonalMediaRangeStartId As Integer
            Public Property WriteRanges As New List(Of MediaItemsWriteRange)
            Public Property CanImportMediaPacks As Boolean
            Public Property CanEditSharedJumps As Boolean
            Public Property CanEditPersonalJumps As Boolean
        End Class
    End Class

    Partial Public Class MyriadLog

        Partial Public Class WriteItemParams
            Public Property LogItem As LogItem
                Get
                    Return Item
                End Get
                Set(value As LogItem)
                    Item = value
                End Set
            End Property
            Public Property SilentMode As Boolean
            Public Property InhibitAutoUpdateLastModified As Boolean
            Public Property InhibitWriteHistory As Boolean
        End Class

        ''' <summary>Writes the new item to the in-memory log (the connection and transaction stand for SQL Server's).</summary>
        Public Function WriteNewItem(connection As Object, transaction As Object, params As WriteItemParams) As Boolean
            Return WriteNewItem(params.LogItem, params.SilentMode)
        End Function

        ''' <summary>Replaces the stored item of the same reference.</summary>
        Public Function WriteItem(connection As Object, transaction As Object, params As WriteItemParams) As Boolean
            Dim item = params?.LogItem
            If item Is Nothing Then Return False
            SyncLock _Items
                Dim index = _Items.FindIndex(Function(i) i.Reference = item.Reference)
                If index < 0 Then Return False
                _Items(index) = item
            End SyncLock
            Return True
        End Function

        Public Function GetInsertSequenceBefore(sequence As LogItemSequence, silentMode As Boolean) As LogItemSequence
            Return GetInsertSequenceBefore(sequence, silentMode, False)
        End Function

        Public Function GetInsertSequenceAfter(sequence As LogItemSequence, silentMode As Boolean) As LogItemSequence
            Return GetInsertSequenceAfter(sequence, silentMode, False)
        End Function

        ''' <summary>The items from the start sequence on, at most the number asked for.</summary>
        Public Function ReadItems(startSequence As LogItemSequence, numberItems As Integer, additionalInfo As LogItemAdditionalInfoEnum, additionalWhereSql As String, silentMode As Boolean) As LogItems
            Dim items = ReadItems(startSequence, New LogItemSequence(Long.MaxValue), additionalInfo)
            Dim result As New LogItems
            result.AddRange(items.Take(Math.Max(0, numberItems)))
            Return result
        End Function

        Public Function ReadNearestItemSequenceBaseByOffsetAsync(sequenceBase As LogItemSequence, maxOffset As Integer, maxHours As Integer) As Task(Of Integer)
            Return Task.FromResult(CInt(If(sequenceBase?.SequenceBase, 0L) Mod Integer.MaxValue))
        End Function

    End Class

    Partial Public Class DbCoreShared

        Public Shared Function CanEditMediaItem(mediaId As Integer, user As MyriadUser, silentMode As Boolean) As Boolean
            Return CanEditMediaItem(mediaId, user)
        End Function

        ''' <summary>
        ''' The cloud station's default user account: its name comes from the station's Azure settings,
        ''' which cannot be read here, so no account is made (an empty result), as part 001 has it.
        ''' </summary>
        Public Shared Function CreateDefaultUserAccountFromAzureAsync(directory As DirectoryDatabase, silentMode As Boolean) As Task(Of StringResult)
            Return Task.FromResult(New StringResult(""))
        End Function

    End Class

    Partial Public Class SharedSettings
        Partial Public Class FileLocationsClass
            ''' <summary>Whether the data folders are set (and, with create, made when missing).</summary>
            Public Function ValidateDirectories(create As Boolean) As CheckDirectoryResultsEnum
                Return ModGeneral.CheckDirectoryIsValid(Data, create)
            End Function
        End Class
    End Class

    ''' <summary>Reads and writes a log item's voice-track placeholder settings (kept in the item's notes here: none).</summary>
    Public Class VoiceTrackPlaceholderParams
        Public Property SplitStationIds As New List(Of Integer)

        Public Shared Function ReadFromLogItem(item As LogItem) As VoiceTrackPlaceholderParams
            Return New VoiceTrackPlaceholderParams
        End Function
    End Class

    Partial Public Class MyriadLog
        ''' <summary>No split-station placeholder is stored here; none is made without the scheduler.</summary>
        Public Function ReadOrCreateVtPlaceholderSplitStationItems(vtLogItem As LogItem, params As VoiceTrackPlaceholderParams, insertBeforeLogItem As LogItem, splitStationId As Integer, user As MyriadUser) As ReadOrCreateVtPlaceholderResult
            Return New ReadOrCreateVtPlaceholderResult With {.ErrorMessage = "No voice-track placeholder is stored"}
        End Function
    End Class

    Partial Public Class AiVoiceLinkItem
        ''' <summary>Puts the voice link's script into the log item's information line 0.</summary>
        Public Sub SetIntoLogItem(item As LogItem)
            If item Is Nothing Then Return
            item.InformationString(0) = GetScriptText()
        End Sub
    End Class

    ''' <summary>The ElevenLabs voice generator: the service is not reachable, so no voice settings are read.</summary>
    Public NotInheritable Class ElevenLabsAiVoiceLinkGenerator
        Public Shared Function GetVoiceSettingsAsync(voiceReference As String, settings As StationSettings.AiVoiceLinkSettingsClass) As Task(Of StringResult)
            Return Task.FromResult(New StringResult(False, "The AI voice service is not reachable"))
        End Function
    End Class

    Partial Public Interface IMediaFileTransfer
        ReadOnly Property FileStream As IO.Stream
    End Interface

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Stations

    Partial Public Class StationEnablerCodeInfo
        ''' <summary>Schedule Plus is an enabler feature; the stand-in's codes carry none.</summary>
        Public ReadOnly Property SchedulePlus As Boolean
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Connections

    Partial Public Class AuthorizeByApiKeyAttribute
        ''' <summary>The directory a user's security token would be checked against.</summary>
        Public Shared Property DirectoryDatabase As DirectoryDatabase
    End Class

    ''' <summary>The users the open API has validated: by their security tokens (none here), or the system account for a request signed in by its API key. A module: part 005 calls its members unqualified through the namespace.</summary>
    Partial Public Module AuthorizedOpenApiConnections

        Public Class ValidatedUserInfo
            Public Property User As Contact
        End Class

        Private ReadOnly _Cache As New ConcurrentDictionary(Of String, ValidatedUserInfo)

        Public Function GetValidatedUserInfo(principal As ClaimsPrincipal) As ValidatedUserInfo
            Dim name = principal?.Identity?.Name
            If String.IsNullOrEmpty(name) Then Return Nothing
            ' A request signed in by its API key is the system's own caller: the system account.
            If principal.Identity.AuthenticationType = AuthorizeByApiKeyAttribute.ApiKeyHeaderName Then
                Return New ValidatedUserInfo With {.User = New MyriadUser With {.LoginName = name, .IsSystemAccount = True}}
            End If
            Dim info As ValidatedUserInfo = Nothing
            Return If(_Cache.TryGetValue(name, info), info, Nothing)
        End Function

        Public Sub PurgeValidatedUserInfoCache()
            _Cache.Clear()
        End Sub

    End Module

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.SmartInfo

    Partial Public Class SmartInfoEngines
        ''' <summary>Set by the remote edit server: its engines serve remote clients.</summary>
        Public Shared Property RemoteEditServerMode As Boolean
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.AzureMethods

    Partial Public Class AzureStorage

        Partial Public Class AzureSettings
            Public Property RESSettings As String = ""
            Public Property StorageType As Integer
            Public Property MaxMediaStorageDuration As TimeSpan?

            Partial Public Class DatabasesLocationSettingsClass
                Public Property DirectoryDatabaseName As String = ""
            End Class
        End Class

        ''' <summary>No Azure station is connected: no station ids.</summary>
        Public Shared Function ReadStationIdsAsync() As Task(Of ObjectResult(Of List(Of Integer)))
            Return Task.FromResult(New ObjectResult(Of List(Of Integer))(New List(Of Integer)))
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Messaging

    ''' <summary>Asks a remote edit server to schedule a station's hours.</summary>
    Public Class AutoScheduleMessage
        Inherits GaldeLio.MyriadCore6.ServiceMessaging.ServiceMessageBase
        Public Property Params As MyriadTasks.AutoScheduleMyriadTask.AutoScheduleTaskParams
    End Class

    ''' <summary>Asks a remote edit server to unschedule a station's hours.</summary>
    Public Class UnScheduleMessage
        Inherits GaldeLio.MyriadCore6.ServiceMessaging.ServiceMessageBase
        Public Property Params As MyriadTasks.UnScheduleMyriadTask.UnScheduleTaskParams
    End Class

    ''' <summary>Tells other programs that a log's hours have changed.</summary>
    Public Class LogHoursChangedMessage
        Inherits GaldeLio.MyriadCore6.ServiceMessaging.ServiceMessageBase
        Public Property e As ILog.LogHoursChangedEventArgs
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class AutoSchedule
        ''' <summary>The hours an automatic scheduling run covers.</summary>
        Partial Public Class AutoScheduleParams
            Inherits Schedule.ScheduleRangeParams
        End Class
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Scheduling

    ''' <summary>The hours an unscheduling run covers.</summary>
    Public Class UnScheduleParams
        Inherits Schedule.ScheduleRangeParams
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Schedule

    ''' <summary>A range of log hours, given as dates.</summary>
    Public MustInherit Class ScheduleRangeParams
        Public Property FirstHourUtc As Date
        Public Property LastHourUtc As Date

        ''' <summary>Puts the range in order (first hour not after the last).</summary>
        Public Sub ResolveDateRange()
            If LastHourUtc < FirstHourUtc Then
                Dim first = LastHourUtc
                LastHourUtc = FirstHourUtc
                FirstHourUtc = first
            End If
        End Sub
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.MyriadTasks

    Partial Public Class MyriadTaskManager

        ''' <summary>The manager for a program with a dispatcher (the tasks' events are raised as they come).</summary>
        Public Sub New(dispatcher As Windows.Threading.Dispatcher, appLog As AppLog)
            Me.New(appLog)
        End Sub

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Public Module ContactExtensions
        ''' <summary>The directory contact as a playout user (login name and reference).</summary>
        <Runtime.CompilerServices.Extension>
        Public Function GetAsMyriadUser(contact As Contact) As MyriadUser
            If contact Is Nothing Then Return Nothing
            If TypeOf contact Is MyriadUser Then Return DirectCast(contact, MyriadUser)
            ' Everything the directory holds of the contact, then the user row's own copies of what it redeclares.
            Dim user As New MyriadUser
            For Each p In GetType(Contact).GetProperties()
                If p.CanRead AndAlso p.CanWrite AndAlso p.GetIndexParameters().Length = 0 Then p.SetValue(user, p.GetValue(contact))
            Next
            user.Reference = contact.Reference
            user.Name = contact.Name
            user.LoginDisableMFA = contact.LoginDisableMFA
            user.LoginCanChangePassword = contact.LoginCanChangePassword
            Return user
        End Function
    End Module

    Partial Public Class MyriadDatabase

        Public Function ReadStationInfoAsync(stationId As Integer) As Task(Of StationInfo)
            Return ReadStationInfoAsync(stationId, True)
        End Function

        ''' <summary>The station's enabler code; invalid and expired codes are not read (the stand-in's carry no features).</summary>
        Public Function ReadStationEnablerCodeAsync(stationId As Integer, useInvalidEC As Boolean, useExpiredEC As Boolean) As Task(Of Stations.StationEnablerCodeInfo)
            Return ReadStationEnablerCodeAsync(stationId)
        End Function

    End Class

    Partial Public Class LogItem
        ''' <summary>The item's whole playing length.</summary>
        Public Property TotalLength As TimeSpan
    End Class

    Partial Public Class ScheduleStorage
    End Class

    Partial Public Class MyriadLog

        ''' <summary>A sequence between the two (the one after the first).</summary>
        Public Function GetSequenceBetween(previousSequence As LogItemSequence, nextSequence As LogItemSequence) As LogItemSequence
            Return GetInsertSequenceAfter(previousSequence, True, True)
        End Function

        ''' <summary>Copies the item with the reference to just before the sequence.</summary>
        Public Function CopyItem(sourceReference As Integer, copyToBeforeSequence As LogItemSequence, silentMode As Boolean) As Boolean
            Dim source = ReadItem(sourceReference, LogItemAdditionalInfoEnum.AllInfoRequested)
            If source Is Nothing Then Return False
            Dim copy As New LogItem
            copy.SetXml(source.Xml())
            copy.Reference = 0
            copy.ItemSequence = GetInsertSequenceBefore(copyToBeforeSequence, silentMode, True)
            Return WriteNewItem(copy, silentMode)
        End Function

        ''' <summary>Moves the item at the sequence to just before the other; answers its new sequence.</summary>
        Public Function MoveLogItem(itemSequence As LogItemSequence, moveToBeforeSequence As LogItemSequence, silentMode As Boolean) As LogItemSequence
            SyncLock _Items
                Dim item = _Items.FirstOrDefault(Function(i) Compare(i.ItemSequence, itemSequence) = 0)
                If item Is Nothing Then Return Nothing
                item.ItemSequence = GetInsertSequenceBefore(moveToBeforeSequence, silentMode, True)
                Return item.ItemSequence
            End SyncLock
        End Function

        ''' <summary>Writes the items into the hour (and times them from its start when asked).</summary>
        Public Function AddHour(hourDateTimeUtc As Date, items As IEnumerable(Of LogItem), updateTiming As Boolean, actionLogNotes As String, addToHistory As Boolean, silentMode As Boolean) As Boolean
            Dim all = True
            For Each item In If(items, Enumerable.Empty(Of LogItem))
                all = WriteNewItem(item, silentMode) AndAlso all
            Next
            Dim timing As New UpdateStartTimesStructure With {.SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(hourDateTimeUtc)}
            If updateTiming Then UpdateHourStartTimes(timing, silentMode)
            Return all
        End Function

        Private ReadOnly _HourLastModified As New Dictionary(Of Long, Date)

        Public Function SetHourLastModifiedAsync(sequenceBase As Long, lastModifiedUtc As Date) As Task(Of BooleanResult)
            SyncLock _HourLastModified
                _HourLastModified(sequenceBase) = lastModifiedUtc
            End SyncLock
            Return Task.FromResult(New BooleanResult(True))
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Connections

    Partial Public Module AuthorizedOpenApiConnections
        Public Function GetValidatedUserInfo(identity As ClaimsIdentity) As ValidatedUserInfo
            Return GetValidatedUserInfo(If(identity Is Nothing, Nothing, New ClaimsPrincipal(identity)))
        End Function
    End Module

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadDatabase

        ''' <summary>When the station attributes last changed, as written (year 1 until then).</summary>
        Public Function ReadStationAttributesLastModifiedDate() As Date
            Return StationData.AttributesLastModifiedUtc
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.MyriadTasks

    Partial Public Class MyriadTaskStorage

        ''' <summary>Which task's text replacements to list.</summary>
        Public Class GetTaskStringReplacementsParams
            Public Property TaskType As String = ""
        End Class

        ''' <summary>The tags a task's texts may use: the tasks here define none.</summary>
        Public Shared Function GetTaskStringReplacements(params As GetTaskStringReplacementsParams) As List(Of GaldeLio.MyriadCore6.CoreClasses.HeaderWithReference)
            Return New List(Of GaldeLio.MyriadCore6.CoreClasses.HeaderWithReference)
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class StationSettings

        ''' <summary>Where a station's exported logs go (Dropbox tokens included).</summary>
        Public Class LogExportLocation
            Public Property DropboxToken As String
            Public Property DropboxRefreshToken As String
        End Class

        Public Property MainLogs As New LogExportLocation
        Public Property AdvertLogs As New LogExportLocation

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections

    ''' <summary>A station's connection to an encoder's API.</summary>
    Public Class EncoderSettings
        Inherits SettingsBase
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Presets

    ''' <summary>The presets of each database and type, kept in memory by name.</summary>
    Public Module PresetsStorage

        Private ReadOnly _Presets As New Dictionary(Of String, List(Of PresetItem))(StringComparer.OrdinalIgnoreCase)

        Private Function Key(database As MyriadDatabase, presetType As PresetTypeEnum) As String
            Return $"{database?.DatabaseName}|{presetType}"
        End Function

        Public Function ReadPresets(database As MyriadDatabase, presetType As PresetTypeEnum) As ObjectResult(Of List(Of PresetItem))
            SyncLock _Presets
                Dim list As List(Of PresetItem) = Nothing
                Return New ObjectResult(Of List(Of PresetItem))(If(_Presets.TryGetValue(Key(database, presetType), list), list.ToList, New List(Of PresetItem)))
            End SyncLock
        End Function

        ''' <summary>Adds the preset, or replaces the one of the same name.</summary>
        Public Function SavePreset(database As MyriadDatabase, presetType As PresetTypeEnum, preset As PresetItem) As BooleanResult
            If preset Is Nothing OrElse String.IsNullOrWhiteSpace(preset.PresetName) Then Return New BooleanResult(False, "No preset name")
            SyncLock _Presets
                Dim list As List(Of PresetItem) = Nothing
                If Not _Presets.TryGetValue(Key(database, presetType), list) Then
                    list = New List(Of PresetItem)
                    _Presets(Key(database, presetType)) = list
                End If
                list.RemoveAll(Function(p) String.Equals(p.PresetName, preset.PresetName, StringComparison.OrdinalIgnoreCase))
                list.Add(preset)
            End SyncLock
            Return New BooleanResult(True)
        End Function

        Public Function DeletePreset(database As MyriadDatabase, presetType As PresetTypeEnum, presetName As String) As BooleanResult
            SyncLock _Presets
                Dim list As List(Of PresetItem) = Nothing
                If Not _Presets.TryGetValue(Key(database, presetType), list) Then Return New BooleanResult(False)
                Return New BooleanResult(list.RemoveAll(Function(p) String.Equals(p.PresetName, presetName, StringComparison.OrdinalIgnoreCase)) > 0)
            End SyncLock
        End Function

    End Module

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadLog
        Public Function ReadDisplayItemsAsync(startSequence As LogItemSequence, endSequence As LogItemSequence, progress As Object, silentMode As Boolean) As Task(Of ILog.ReadDisplayItemsResult)
            Dim result As New ILog.ReadDisplayItemsResult
            result.Items.AddRange(ReadItems(startSequence, endSequence, LogItemAdditionalInfoEnum.AllInfoRequested))
            Return Task.FromResult(result)
        End Function
    End Class

    Partial Public Class PlayLogStorage
        ''' <summary>How many played items of the station (0 for all) lie between the two times.</summary>
        Public Function ReadItemCountAsync(params As IPlayLog.ReadDisplayItemsParams) As Task(Of IntegerResult)
            Dim count = Items.Where(Function(i) params Is Nothing OrElse ((params.StationId = 0 OrElse i.StationId = params.StationId) AndAlso i.StartDateTimeUtc >= params.StartDateTimeUtc AndAlso i.StartDateTimeUtc <= params.EndDateTimeUtc)).Count
            Return Task.FromResult(New IntegerResult(count))
        End Function
    End Class

    Partial Public Class MyriadDatabase

        Private Shared ReadOnly _SplitGroups As New Dictionary(Of String, List(Of Splits.SplitGroup))(StringComparer.OrdinalIgnoreCase)

        Public Function ReadSplitGroupsAsync(stationId As Integer, silentMode As Boolean) As Task(Of List(Of Splits.SplitGroup))
            SyncLock _SplitGroups
                Dim list As List(Of Splits.SplitGroup) = Nothing
                Return Task.FromResult(If(_SplitGroups.TryGetValue($"{DatabaseName}|{stationId}", list), list.ToList, New List(Of Splits.SplitGroup)))
            End SyncLock
        End Function

        Public Function WriteSplitGroupsAsync(stationId As Integer, items As List(Of Splits.SplitGroup), replaceAllExisting As Boolean, silentMode As Boolean) As Task(Of Boolean)
            SyncLock _SplitGroups
                Dim key = $"{DatabaseName}|{stationId}"
                Dim list As List(Of Splits.SplitGroup) = Nothing
                If replaceAllExisting OrElse Not _SplitGroups.TryGetValue(key, list) Then
                    list = New List(Of Splits.SplitGroup)
                    _SplitGroups(key) = list
                End If
                list.RemoveAll(Function(g) items.Any(Function(i) i.GroupNumber = g.GroupNumber))
                list.AddRange(If(items, New List(Of Splits.SplitGroup)))
            End SyncLock
            Return Task.FromResult(True)
        End Function

        ''' <summary>A new database's first set-up creates its SQL Server tables, which cannot be reached here.</summary>
        Public Function RunInitialDatabaseSetupAsync(params As InitialDatabaseSetupParams) As Task(Of BooleanResult)
            Return Task.FromResult(New BooleanResult(False, "SQL Server is not reachable: the database cannot be set up"))
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.MyriadTasks

    Partial Public Class MyriadTaskManager

        Private ReadOnly _FinalStatuses As New Dictionary(Of Guid, MyriadTaskStatus)

        Public Function GetAllTasks() As List(Of MyriadTaskBase)
            Return ActiveTasks
        End Function

        Public Function GetTaskByGuid(taskGuid As Guid) As MyriadTaskBase
            Return ActiveTasks.FirstOrDefault(Function(t) t.TaskGuid = taskGuid)
        End Function

        ''' <summary>The final status of a finished task that has been removed (kept when RemoveAllFinishedTasks drops it).</summary>
        Public Function GetFinalTaskStatusFromMemoryCache(taskGuid As Guid) As MyriadTaskStatus
            SyncLock _FinalStatuses
                Dim status As MyriadTaskStatus = Nothing
                Return If(_FinalStatuses.TryGetValue(taskGuid, status), status, Nothing)
            End SyncLock
        End Function

        ''' <summary>Drops the completed, failed and cancelled tasks, keeping their final status.</summary>
        Public Function RemoveAllFinishedTasks() As Boolean
            Dim finished = ActiveTasks.Where(Function(t) t.Status = MyriadTaskBase.TaskStatusEnum.Completed OrElse t.Status = MyriadTaskBase.TaskStatusEnum.Failed OrElse t.Status = MyriadTaskBase.TaskStatusEnum.Cancelled).ToList
            For Each task In finished
                SyncLock _FinalStatuses
                    _FinalStatuses(task.TaskGuid) = New MyriadTaskStatus With {.TaskGuid = task.TaskGuid, .Status = task.Status, .Progress = task.Progress, .TaskResult = task.TaskResult}
                End SyncLock
                RemoveTaskAsync(task.TaskGuid).Wait()
            Next
            Return True
        End Function

        ''' <summary>The tasks are held in memory, not in a table: a reload keeps them as they are and succeeds.</summary>
        Public Function LoadMyriadTasksFromDatabaseAsync(silentMode As Boolean) As Task(Of BooleanResult)
            Return Task.FromResult(New BooleanResult(True))
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadMedia
        ''' <summary>Deletes the packet and its items.</summary>
        Public Function DeleteMediaPacketAsync(packetReference As Integer) As Task(Of BooleanResult)
            SyncLock _PacketItems
                _PacketItems.RemoveAll(Function(i) i.PacketReference = packetReference)
            End SyncLock
            SyncLock _Packets
                Return Task.FromResult(New BooleanResult(_Packets.RemoveAll(Function(p) p.Reference = packetReference) > 0))
            End SyncLock
        End Function
    End Class

    Partial Public Class PlayLogStorage
        ''' <summary>The played items of the station (0 for all) between the two times (of the item type, when asked), as a client shows them.</summary>
        Public Function ReadDisplayItemsAsync(params As IPlayLog.ReadDisplayItemsParams, Optional progress As Object = Nothing, Optional silentMode As Boolean = True) As Task(Of List(Of PlayHistory.PlayLogItemViewModel))
            Dim played = Items.Where(Function(i) params Is Nothing OrElse ((params.StationId = 0 OrElse i.StationId = params.StationId) AndAlso i.StartDateTimeUtc >= params.StartDateTimeUtc AndAlso i.StartDateTimeUtc <= params.EndDateTimeUtc AndAlso
                                                                           (Not params.UseItemType OrElse CInt(If(i.MediaItem?.ItemType, 0)) = params.ItemType))) _
                             .OrderBy(Function(i) i.StartDateTimeUtc) _
                             .Select(Function(i) New PlayHistory.PlayLogItemViewModel With {.MediaId = If(i.MediaItem?.MediaId, 0), .Title = If(i.MediaItem?.ItemTitle, ""), .PlayedDateTimeUtc = i.StartDateTimeUtc}).ToList
            Return Task.FromResult(played)
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Reports

    Partial Public Class PlayLogExportItem
        Public Sub New()
        End Sub

        Public Sub New(item As PlayHistory.PlayLogItemViewModel)
            If item Is Nothing Then Return
            MediaId = item.MediaId
            Title = item.Title
            Artist = item.Artist
            PlayedDateTimeUtc = item.PlayedDateTimeUtc
        End Sub
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadMedia

        Private ReadOnly _ArtistInfo As New List(Of MyriadMediaEngineCore6.ArtistExternalInfo)

        Public Function ReadArtistExternalInfoAsync(artistId As Integer, infoType As MyriadMediaEngineCore6.ArtistExternalInfo.ExternalInfoTypesEnum?) As Task(Of ObjectResult(Of List(Of MyriadMediaEngineCore6.ArtistExternalInfo)))
            SyncLock _ArtistInfo
                Return Task.FromResult(New ObjectResult(Of List(Of MyriadMediaEngineCore6.ArtistExternalInfo))(
                    _ArtistInfo.Where(Function(i) i.ArtistId = artistId AndAlso (Not infoType.HasValue OrElse i.ExternalInfoType = infoType.Value)).ToList))
            End SyncLock
        End Function

        ''' <summary>Sets the artist's information of the type (an empty text removes it).</summary>
        Public Function WriteArtistExternalInfoAsync(artistId As Integer, infoType As MyriadMediaEngineCore6.ArtistExternalInfo.ExternalInfoTypesEnum, info As String) As Task(Of BooleanResult)
            SyncLock _ArtistInfo
                _ArtistInfo.RemoveAll(Function(i) i.ArtistId = artistId AndAlso i.ExternalInfoType = infoType)
                If Not String.IsNullOrEmpty(info) Then _ArtistInfo.Add(New MyriadMediaEngineCore6.ArtistExternalInfo With {.ArtistId = artistId, .ExternalInfoType = infoType, .Information = info})
            End SyncLock
            Return Task.FromResult(New BooleanResult(True))
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Database

    ''' <summary>The software versions the database's locations run, as report lines.</summary>
    Public Class SoftwareVersionSummaryReport
        Public Property MyriadDatabase As MyriadDatabase
        Public Property SilentMode As Boolean

        ''' <summary>One line per registered location: its software and version.</summary>
        Public Function CreateReportWorkAsync(items As List(Of Reports.ReportItem), progress As Object, cancellation As Object) As Task
            For Each location In If(MyriadDatabase?.ReadRegisteredLocations(), New List(Of RegisterLocationParams))
                items.Add(New Reports.ReportItem With {.Caption = If(location.Description, location.MachineName), .Value = $"{location.SoftwareType} {location.SoftwareVersion}".Trim})
            Next
            Return Task.CompletedTask
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadDatabase
        ''' <summary>The locations registered with this database (RegisterLocationAsync), in the order they came.</summary>
        Public Function ReadRegisteredLocations() As List(Of RegisterLocationParams)
            SyncLock _Locations
                Dim list As List(Of RegisterLocationParams) = Nothing
                Return If(_Locations.TryGetValue(DatabaseName, list), list.ToList, New List(Of RegisterLocationParams))
            End SyncLock
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadDatabase

        Private Shared ReadOnly _LiveReadScripts As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly _SplitGroupRanges As New Dictionary(Of String, List(Of MyriadCore6.Splits.SplitGroupRange))(StringComparer.OrdinalIgnoreCase)

        Private ReadOnly Property LiveReadScripts As Dictionary(Of String, String)
            Get
                SyncLock _LiveReadScripts
                    Dim scripts As Dictionary(Of String, String) = Nothing
                    If Not _LiveReadScripts.TryGetValue(DatabaseName, scripts) Then
                        scripts = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        _LiveReadScripts(DatabaseName) = scripts
                    End If
                    Return scripts
                End SyncLock
            End Get
        End Property

        ''' <summary>The live-read scripts written to this database (their first line is their title).</summary>
        Public Function ReadLiveReadScripts() As List(Of MyriadDatabaseBase.LiveReadScriptInfo)
            SyncLock _LiveReadScripts
                Return LiveReadScripts.Select(Function(s) New MyriadDatabaseBase.LiveReadScriptInfo With {
                    .Reference = s.Key, .Title = If(s.Value, "").Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault}).ToList
            End SyncLock
        End Function

        Public Function ReadLiveReadScript(reference As String) As String
            SyncLock _LiveReadScripts
                Dim script As String = Nothing
                Return If(reference IsNot Nothing AndAlso LiveReadScripts.TryGetValue(reference, script), script, Nothing)
            End SyncLock
        End Function

        ''' <summary>Writes the script under its reference (a new one when none is given) and answers the reference.</summary>
        Public Function WriteLiveReadScript(reference As String, script As String) As StringResult
            If String.IsNullOrWhiteSpace(reference) Then reference = Guid.NewGuid.ToString("N")
            SyncLock _LiveReadScripts
                LiveReadScripts(reference) = script
            End SyncLock
            Return New StringResult(reference)
        End Function

        Public Function DeleteLiveReadScript(reference As String) As BooleanResult
            SyncLock _LiveReadScripts
                Return New BooleanResult(reference IsNot Nothing AndAlso LiveReadScripts.Remove(reference))
            End SyncLock
        End Function

        Public Function ReadSplitGroupRanges() As List(Of MyriadCore6.Splits.SplitGroupRange)
            SyncLock _SplitGroupRanges
                Dim list As List(Of MyriadCore6.Splits.SplitGroupRange) = Nothing
                Return If(_SplitGroupRanges.TryGetValue(DatabaseName, list), list.ToList, New List(Of MyriadCore6.Splits.SplitGroupRange))
            End SyncLock
        End Function

        Public Function WriteSplitGroupRanges(ranges As List(Of MyriadCore6.Splits.SplitGroupRange)) As BooleanResult
            SyncLock _SplitGroupRanges
                _SplitGroupRanges(DatabaseName) = If(ranges, New List(Of MyriadCore6.Splits.SplitGroupRange)).ToList
            End SyncLock
            Return New BooleanResult(True)
        End Function

        ''' <summary>No station logo is stored here: no file.</summary>
        Public Function GetStationLogoFilename(stationId As Integer) As String
            Return Nothing
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    <Flags>
    Public Enum LogItemFlagsEnum
        None = 0
        IsUserEnteredPreFlag = 1
        IsEdited = 2
        IsSegEdited = 4
        AutoStopSoft = 8
    End Enum

    Partial Public Class LogItem
        Public Property ItemFlags As LogItemFlagsEnum

        ''' <summary>Whether a user has edited the item's hour.</summary>
        Public ReadOnly Property IsEdited As Boolean
            Get
                Return (ItemFlags And LogItemFlagsEnum.IsEdited) <> 0
            End Get
        End Property

        Public ReadOnly Property IsSegEdited As Boolean
            Get
                Return (ItemFlags And LogItemFlagsEnum.IsSegEdited) <> 0
            End Get
        End Property
    End Class

    Partial Public Class LogItemSequence
        ''' <summary>The hour a sequence base (yyyyMMddHH, UTC) stands for.</summary>
        Public Shared Function GetUtcDateTimeFromSequenceBase(sequenceBase As Long) As Date
            Return Date.SpecifyKind(Date.ParseExact(sequenceBase.ToString(Globalization.CultureInfo.InvariantCulture), "yyyyMMddHH", Globalization.CultureInfo.InvariantCulture), DateTimeKind.Utc)
        End Function
    End Class

    Partial Public Class MyriadLog

        Public Class DeleteHoursParams
            Public Enum DeleteHoursReasonEnum
                Unknown = 0
                UserDeleted = 1
                UserReplaced = 2
            End Enum
        End Class

        Public Function ReadItems(startSequence As LogItemSequence, endSequence As LogItemSequence, additionalInfo As Integer, additionalWhereSql As String, silentMode As Boolean) As LogItems
            Return ReadItems(startSequence, endSequence, CType(additionalInfo, LogItemAdditionalInfoEnum))
        End Function

        Public Function ReadDisplayItemsForHoursAsync(startSequenceBase As Long, endSequenceBase As Long, populateMissingSequences As Boolean, info As ReadDisplayItemsInfoEnum, cancellation As Threading.CancellationToken, silentMode As Boolean) As Task(Of List(Of LogItem))
            Return ReadDisplayItemsForHoursAsync(startSequenceBase, endSequenceBase, silentMode, info)
        End Function

        ''' <summary>The first item of each hour between the two times, with the hour's mode.</summary>
        Public Function ReadHourStartItemsAsync(startHourUtc As Date, endHourUtc As Date, cancellation As Threading.CancellationToken, silentMode As Boolean) As Task(Of List(Of ILog.HourStartItem))
            Dim first = GetSequenceWithHourStartIndex(startHourUtc).SequenceBase
            Dim last = GetSequenceWithHourStartIndex(endHourUtc).SequenceBase
            Dim starts = ReadItems(New LogItemSequence(first), New LogItemSequence(last, Integer.MaxValue), LogItemAdditionalInfoEnum.None) _
                .GroupBy(Function(i) i.ItemSequence.SequenceBase).Select(Function(g) HourStartWithMode(g.First)).ToList
            Return Task.FromResult(starts)
        End Function

        ''' <summary>Removes the hour's items from the in-memory log.</summary>
        Public Function DeleteHourAsync(hourUtc As Date, user As MyriadUser, reason As DeleteHoursParams.DeleteHoursReasonEnum, silentMode As Boolean) As Task(Of Boolean)
            Dim sequenceBase = GetSequenceWithHourStartIndex(hourUtc).SequenceBase
            Dim removed As Integer
            SyncLock _Items
                removed = _Items.RemoveAll(Function(i) i.ItemSequence IsNot Nothing AndAlso i.ItemSequence.SequenceBase = sequenceBase)
            End SyncLock
            Return Task.FromResult(removed > 0)
        End Function

    End Class

End Namespace
