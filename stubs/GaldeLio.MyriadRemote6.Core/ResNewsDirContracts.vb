' Stand-in for the maker's GaldeLio.MyriadRemote6.Core and GaldeLio.MyriadPlayoutCore6 libraries (not
' served by any registry): the members of the remote edit hub's service contracts that part 005's
' news, directory, database, tasks and live-room pieces (and the base piece ConnectionSr.StagingCommandsAndHousekeeping, whose
' category lookup the directory's contact search calls) implement, each with the signature the piece
' implements it with (what IConnectionSr, IDatabaseSr, IDirectorySr, ITasksSr ... hold of theirs),
' and the parameter and answer types nested in those contracts. Declarations and plain data.
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks
Imports GaldeLio.MyriadDatabaseCore6.Notifications
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IConnectionSr
        Function DeleteUserSecurityToken(params As DeleteTokenParams) As Task(Of BooleanResult)
        Function RevokeUserSecurityToken(params As RevokeTokenParams) As Task(Of BooleanResult)
        Function ReadRegisteredApplicationAreas() As Task(Of ObjectResult(Of List(Of KeyValuePair(Of Integer, String))))
        Function GetTaskStatus(taskGuid As Guid) As Task(Of ObjectResult(Of MyriadTaskStatus))
        Function GetMyTasks() As Task(Of ObjectResult(Of List(Of MyriadTaskBase)))
        Function GetTasksByContactReference(contactReference As Integer) As Task(Of ObjectResult(Of List(Of MyriadTaskBase)))
        Function GetAllTasks() As Task(Of ObjectResult(Of List(Of MyriadTaskBase)))
        Function PublishNewsStoryToSendTo(storyReference As Integer, sendToLocationId As Integer, params As MyriadDatabaseCore6.News.SendTo.SendToParams) As Task(Of BooleanResult)
        Function SearchNewsEditHistory(params As MyriadDatabaseCore6.News.SearchNewsEditHistoryParams) As Task(Of ObjectResult(Of List(Of MyriadDatabaseCore6.News.EditHistoryItem)))
        Function ReadNewsLocationNames() As Task(Of ObjectResult(Of List(Of String)))
        Function RemoveLiveRoomFromLocation(locationId As Integer) As Task(Of BooleanResult)
        ' The base piece (ConnectionSr.StagingCommandsAndHousekeeping) that holds the contact search's category lookup.
        Function DeleteFileFromStaging(filename As String) As BooleanResult
        Function GetAllFilesInfoInStaging() As ObjectResult(Of List(Of IConnectionSr.StagedFileInfo))
        Function GetAllCommands() As ObjectResult(Of List(Of MyriadPlayoutCore6.Commands.CommandDetailsStructure))
        Function GetAllCommandExamples() As ObjectResult(Of List(Of MyriadPlayoutCore6.Commands.CommandExampleStructure))
        Function GetAllCommandLanguageStrings() As ObjectResult(Of List(Of MyriadPlayoutCore6.Commands.CommandLanguageStructure))
        Function GetAvailableCommandsText() As StringResult
        Function GetAvailableCommandsHtml() As StringResult
        Function RunHousekeeping() As BooleanResult
        Function GetStorageInfo() As ObjectResult(Of IConnectionSr.StorageResults)
        Function GetImporterGroupStringReplacementTags() As ObjectResult(Of List(Of MyriadCore6.CoreClasses.HeaderWithReference))
    End Interface

    Partial Public Interface IDatabaseSr
        Function GetNewsStoryCategories() As Task(Of ObjectResult(Of List(Of MyriadDatabaseCore6.News.Database.Category)))
        Function ReadNotificationChannels(isEnabled As Boolean?) As Task(Of ObjectResult(Of List(Of ChannelBase)))
        Function ReadNotificationSubscriptions(notificationClass As NotificationClassEnum?, notificationReference As String) As Task(Of ObjectResult(Of List(Of Subscription)))
        Function WriteNotificationChannels(jItems As Newtonsoft.Json.Linq.JArray, replaceAllExisting As Boolean) As Task(Of BooleanResult)
        Function WriteDatabaseSettingsWithParams(settings As DatabaseSettings, params As IDatabaseSr.WriteDatabaseSettingsParams) As Task(Of BooleanResult)
        ' The base piece ConnectionSr.DatabaseReportsAndSettings, whose settings write hands on to WriteDatabaseSettingsWithParams.
        Function ReadDatabaseFileStatsReport() As Task(Of ObjectResult(Of List(Of MyriadDatabaseCore6.Reports.ReportItem)))
        Function ReadStationInformationReport() As Task(Of ObjectResult(Of List(Of MyriadDatabaseCore6.Reports.ReportItem)))
        Function WriteDatabaseSettings(settings As DatabaseSettings) As Task(Of BooleanResult)

        ''' <summary>What a database settings write keeps of the settings already stored.</summary>
        Class WriteDatabaseSettingsParams
            Public Property PreserveMediaFormatSettings As Boolean
            Public Property PreserveRemoteSettings As Boolean
        End Class
    End Interface

    Partial Public Interface IImporterGroupsSr
        Function ReadAvailableImporterGroupLogs(groupReference As Integer) As Task(Of ObjectResult(Of List(Of String)))
        Function ReadImporterGroupLogItems(groupReference As Integer, logName As String) As Task(Of ObjectResult(Of List(Of AppLogItemStruct)))
    End Interface

    ''' <summary>The news database settings read of the database contract.</summary>
    Public Interface IMyriadDatabaseNewsSr
        Function ReadNewsDatabaseSettings() As Task(Of ObjectResult(Of MyriadDatabaseCore6.News.Database.NewsDatabaseSettings))
    End Interface


    Partial Public Interface IReportsSr
        Function ReadUserSummaryReport() As Task(Of ObjectResult(Of List(Of MyriadDatabaseCore6.Reports.ReportItem)))
    End Interface

    Partial Public Interface ISecuritySr
        Function CreateSoftwareAccount(loginName As String, fullName As String, requestedPermissions As List(Of String)) As Task(Of IDirectorySr.CreateAccountResult)
        Function DeleteContact(contactReference As Integer) As Task(Of BooleanResult)
        Function OTPCompleteEnrol(userCode As String) As Task(Of BooleanResult)
        Function OTPDisable(userCode As String) As Task(Of BooleanResult)
    End Interface

    Partial Public Interface ISessionSr
        Function ReadContactsModifiedSince(elementType As DirectoryElementTypeEnum, modifiedSinceUtc As Date?) As Task(Of ObjectResult(Of List(Of DirectoryElementModifiedSinceResult)))
    End Interface

    Partial Public Interface IVoiceTracksSr
        Function ReadAllContactsWithStreamUrl() As Task(Of ObjectResult(Of List(Of ContactUrlStreamInfo)))
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core.MyriadTasks

    Partial Public Interface ITasksSr
        Function CreateAutoRemovingTestTask() As Task(Of GuidResult)
        Function CancelTask(taskGuid As Guid) As Task(Of BooleanResult)
        Function RemoveTask(taskGuid As Guid) As Task(Of BooleanResult)
        Function GetTaskByGuid(taskGuid As Guid) As Task(Of ObjectResult(Of MyriadTaskBase))
        Function ReadMyriadTaskByReference(reference As Integer) As Task(Of ObjectResult(Of MyriadTaskInfo))
        Function ReadMyriadTaskByGuid(guid As Guid) As Task(Of ObjectResult(Of MyriadTaskInfo))
        Function DeleteMyriadTask(reference As Integer) As Task(Of BooleanResult)
    End Interface

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6

    Partial Public Interface ICredentialsSr
        Function ReadFeatureEnabledStations(stationType As StationInfo.StationTypeEnum, features As Stations.EnablerCodeFeaturesFlags) As Task(Of ObjectResult(Of List(Of StationInfo)))
        Function SetUserPassword(contactReference As Integer, newPassword As String) As Task(Of BooleanResult)
        Function ReadUserParameters(contactReference As Integer) As Task(Of StringResult)
        Function WriteUserParameters(params As String) As Task(Of BooleanResult)
        Function WriteNotificationSubscriptions(notificationClass As NotificationClassEnum, items As List(Of Subscription)) As Task(Of BooleanResult)
    End Interface

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Connections.RES

    Partial Public Interface IDirectorySr
        Function ReadContactByGuid(contactGuid As Guid) As Task(Of ObjectResult(Of Contact))
        Function ReadContactByLoginName(loginName As String) As Task(Of ObjectResult(Of Contact))
        Function ReadContacts(params As MyriadCore6.Connections.RES.IConnectionBase.ReadContactsParams) As Task(Of ObjectResult(Of List(Of FilteredContact)))
        Function WriteContact(contact As Contact) As Task(Of IntegerResult)
        Function WriteContactWithParams(contact As Contact, params As DirectoryDatabase.WriteParams) As Task(Of IntegerResult)
        Function TombstoneContact(contactReference As Integer, params As DirectoryDatabase.TombstoneParams) As Task(Of BooleanResult)
        Function ReadDirectoryUserCounts() As Task(Of ObjectResult(Of DirectoryUserCounts))
        Function ReadContactCategories() As Task(Of ObjectResult(Of List(Of Category)))
        Function ReadContactCategoriesLastModifiedDate() As Task(Of DateTimeResult)
        Function WriteContactCategories(categories As List(Of Category), params As WritePropertiesParams) As Task(Of BooleanResult)
        Function ReadContactSecurityGroups() As Task(Of ObjectResult(Of List(Of SecurityGroup)))
        Function ReadContactApplicationPermissionInfos() As Task(Of ObjectResult(Of List(Of ApplicationPermissionInfo)))
        Function ReadContactPermissions(contactReference As Integer) As Task(Of ObjectResult(Of PermissionsList))
        Function ReadSecurityGroupPermissions(securityGroupReference As Integer) As Task(Of ObjectResult(Of PermissionsList))
        Function WriteSecurityGroupPermissions(securityGroupReference As Integer, permissions As PermissionsList) As Task(Of BooleanResult)
        Function ReadDirectoryHistory(params As ReadDirectoryHistoryParams) As Task(Of ObjectResult(Of List(Of EventItem)))
        Function ClearUserOTPKey(contactReference As Integer) As Task(Of BooleanResult)
        Function ReadUserSecurityTokens(contactReference As Integer) As Task(Of ObjectResult(Of List(Of UserSecurityToken)))
        Function IssueUserSecurityToken(params As IssueUserSecurityTokenParams) As Task(Of ObjectResult(Of UserSecurityToken))
        Function ReadRegisteredEvents(applicationAreaId As Integer) As Task(Of ObjectResult(Of List(Of KeyValuePair(Of Integer, String))))
        Function ReadDirectoryLocationNames() As Task(Of ObjectResult(Of List(Of String)))
        Function ReadDirectorySettings() As Task(Of ObjectResult(Of DirectorySettings))
        Function WriteDirectorySettingsWithParams(settings As DirectorySettings, params As WriteDirectorySettingsParams) As Task(Of BooleanResult)
        Function ReadSecurityGroups() As Task(Of ObjectResult(Of List(Of SecurityGroup)))
        Function ReadSecurityGroupsLastModifiedDate() As Task(Of DateTimeResult)
        Function WriteSecurityGroups(groups As List(Of SecurityGroup), params As WritePropertiesParams) As Task(Of BooleanResult)
    End Interface

    Partial Public Interface IMediaSr
        Function ReadNoteTypes() As Task(Of ObjectResult(Of List(Of NoteType)))
        Function ReadAllMediaPacketsViewModel(stationId As Integer, itemType As MyriadCore6.MediaItemTypes?, categoryNumber As Integer?, readPacketItems As Boolean) As Task(Of ObjectResult(Of List(Of Packets.MediaPacketViewModel)))
        Function ReadMediaPacketViewModel(packetReference As Integer) As Task(Of ObjectResult(Of Packets.MediaPacketViewModel))
        Function WriteMediaPacketInfo(packet As Packets.MediaPacketInfo) As Task(Of IntegerResult)
        Function ReadMediaItemFutureMove(reference As Integer) As Task(Of ObjectResult(Of FutureMoves.MediaItemFutureMove))
        Function ReadMediaItemFutureMoveInfo(mediaId As Integer, mediaItemType As MyriadCore6.MediaItemTypes, attributesStationId As Integer?) As Task(Of MyriadMedia.MediaItemFutureMoveInfoResult)
        Function WriteMediaItemFutureMove(futureMove As FutureMoves.MediaItemFutureMove) As Task(Of BooleanResult)
    End Interface

    Partial Public Interface IScheduleSr
        Function WriteClockAssignmentSet(assignmentSet As ClockAssignmentSet) As Task(Of IntegerResult)
    End Interface

End Namespace
