' Stand-in for the maker's GaldeLio.MyriadRemote6.Core and GaldeLio.MyriadPlayoutCore6 libraries (not
' served by any registry): the further members of the remote edit hub's service contracts that part 005's
' log and schedule task and notification pieces of ConnectionSr implement, each with the signature of its implementation.
' Declarations only.
Imports GaldeLio.Common6
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Schedule
Imports GaldeLio.MyriadMediaEngineCore6
Imports Newtonsoft.Json.Linq
Imports GaldeLio.MyriadDatabaseCore6.Schedule.Storage
Imports GaldeLio.MyriadDatabaseCore6.LogHourMixdownMyriadTask
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks.RefreshLogMyriadTask

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IConnectionSr
        Function MixdownLogHour(params As LogHourMixdownTaskParams) As Task(Of GuidResult)
        Function RefreshLogByTask(stationId As Integer, callbackId As Integer, params As LogRefreshParams) As Task(Of GuidResult)
    End Interface

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Connections.RES

    Partial Public Interface ILogSr
        Function RequestLogChangeNotificationAsync(stationId As Integer, startHourUtc As Date, endHourUtc As Date, notificationReference As Integer) As Task(Of BooleanResult)
        Function PublishLogHourToMixcloud(params As PublishLogHourToMixcloudMyriadTask.PublishLogHourToMixcloudTaskParams) As Task(Of GuidResult)
    End Interface

    Partial Public Interface IScheduleSr
        Function AutoScheduleLogByTask(jParams As JObject, callbackId As Integer) As Task(Of GuidResult)
        Function UnScheduleLogByTask(params As UnScheduleLogByTaskParams, callbackId As Integer) As Task(Of GuidResult)
        Function RemoveAdvertsFromLogByTask(params As RemoveAdvertsFromLogByTaskParams, callbackId As Integer) As Task(Of GuidResult)
        Function ScheduleAdvertsByTask(params As ScheduleAdvertsByTaskParams, callbackId As Integer) As Task(Of GuidResult)
        Function ReadScheduleElements(scheduleElementType As ScheduleElementTypeEnum, stationId As Integer, includeDeletedItems As Boolean) As Task(Of ObjectResult(Of List(Of IScheduleElement)))
        Function GetNewClock(stationId As Integer) As Task(Of ObjectResult(Of Clock))
        Function CanEditScheduledLogHour(stationId As Integer, hourUtc As DateTime) As BooleanResult
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IVoiceTracksSr
        Function RemoveLogChangeNotification(stationId As Integer, notificationReference As Integer) As VoidResult
    End Interface

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Connections.RES

    Partial Public Interface IMediaSr
        Function ReadMediaItem(mediaId As Integer, additionalInfo As MediaItemAdditionalInfoEnum, useReadCache As Boolean) As ObjectResult(Of MediaItem)
        Function ReadMediaItemFileInfo(mediaId As Integer) As MyriadMedia.ReadMediaItemFileInfoResult
        Function GetMediaItemFilename(mediaId As Integer, formatType As AudioFormat.FormatTypeEnum) As ObjectResult(Of String)
        Function ReadMediaItemFiles(mediaId As Integer, includeSubFolders As Boolean) As ObjectResult(Of List(Of String))
        Function FindFirstAvailableMediaId(fromId As Integer) As IntegerResult
        Function FindFirstAvailablePersonalMediaId() As IntegerResult
        Function ReadMediaItemHasPreviousVersions(mediaId As Integer) As BooleanResult
        Function ReadMediaItemPreviousVersions(mediaId As Integer) As ObjectResult(Of List(Of MyriadMedia.DeletedItemInfo))
        Function ReadMediaRangeForId(mediaId As Integer) As ObjectResult(Of MediaRange)
        Function GetMediaPeakFileDownloadPath(mediaId As Integer) As StringResult
    End Interface

End Namespace
