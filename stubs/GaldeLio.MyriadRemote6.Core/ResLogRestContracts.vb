' Stand-in for the maker's GaldeLio.MyriadRemote6.Core and GaldeLio.MyriadPlayoutCore6 libraries (not
' served by any registry): the further members of the remote edit hub's service contracts that part 005's
' log and schedule task and notification pieces of ConnectionSr implement, each with the signature of its implementation.
' Declarations only.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.DateTimeExt
Imports GaldeLio.Common6.Extensions6
Imports GaldeLio.Common6.LogEngine
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.Remote
Imports GaldeLio.Common6.Utilities
Imports GaldeLio.Directory6
Imports GaldeLio.Directory6.ObjectTypes
Imports GaldeLio.IlmClient
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Categorisation.NewsManagement
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCore6.Connections.MediaEngine.Services
Imports GaldeLio.MyriadCore6.CoreClasses
Imports GaldeLio.MyriadCore6.Debug
Imports GaldeLio.MyriadCore6.FileServers
Imports GaldeLio.MyriadCore6.MyriadCoreServer
Imports GaldeLio.MyriadCore6.MyriadMediaItemsCore6
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadDatabaseCore6.Bookings
Imports GaldeLio.MyriadDatabaseCore6.DSP
Imports GaldeLio.MyriadDatabaseCore6.Locations
Imports GaldeLio.MyriadDatabaseCore6.Media
Imports GaldeLio.MyriadDatabaseCore6.Messaging
Imports GaldeLio.MyriadDatabaseCore6.MyriadLog
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Bulletins
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Enums
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadDatabaseCore6.News.Stories.Segments
Imports GaldeLio.MyriadDatabaseCore6.News.Themes
Imports GaldeLio.MyriadDatabaseCore6.Notifications
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadDatabaseCore6.Schedule
Imports GaldeLio.MyriadDatabaseCore6.Security
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo
Imports GaldeLio.MyriadDatabaseCore6.Songfacts
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadDatabaseCore6.Utilities
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.AppLogItemStruct
Imports GaldeLio.MyriadMediaEngineCore6.FileSources
Imports GaldeLio.MyriadMediaEngineCore6.MediaEngCoreShared
Imports GaldeLio.MyriadMediaEngineCore6.RES
Imports GaldeLio.MyriadMediaEngineCore6.Streams
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6.Database
Imports GaldeLio.MyriadNewsDatabaseCore6.GeneralModels
Imports GaldeLio.MyriadNewsDatabaseCore6.Narrations
Imports GaldeLio.MyriadNewsDatabaseCore6.ObjectTypes
Imports GaldeLio.MyriadNewsDatabaseCore6.Objects
Imports GaldeLio.MyriadNewsDatabaseCore6.Project
Imports GaldeLio.MyriadNewsDatabaseCore6.Search
Imports GaldeLio.MyriadNewsDatabaseCore6.Sources
Imports GaldeLio.MyriadNewsDatabaseCore6.Stories
Imports GaldeLio.MyriadNewsDatabaseCore6.Story
Imports GaldeLio.MyriadNewsDatabaseCore6.Templates
Imports GaldeLio.MyriadNewsDatabaseCore6.User
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Classes.BreakInsertion
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Database
Imports GaldeLio.MyriadPlayoutCore6.News6.Connection
Imports GaldeLio.MyriadPlayoutCore6.NewsChange
Imports GaldeLio.MyriadPlayoutCore6.Playout
Imports GaldeLio.MyriadPlayoutCore6.Plugging
Imports GaldeLio.MyriadPlayoutCore6.RemoteClient6
Imports GaldeLio.MyriadPlayoutCore6.TextToSpeech
Imports GaldeLio.MyriadPublicData.Core
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadDelivery
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks.TaskJobBase
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports GaldeLio.PlayoutEngine
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Client
Imports Microsoft.AspNet.SignalR.Hubs
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.IO
Imports System.IO.Compression
Imports System.Linq
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Security
Imports System.Security.Permissions
Imports System.Threading.Tasks
Imports System.Web.Http
Imports GaldeLio.MyriadDatabaseCore6.Reports
Imports GaldeLio.MyriadDatabaseCore6.PlayHistory
Imports GaldeLio.MyriadDatabaseCore6.Schedule.Rules
Imports GaldeLio.MyriadDatabaseCore6.Schedule.Storage
Imports GaldeLio.MyriadDatabaseCore6.Reports.SchedulingReports
Imports GaldeLio.MyriadDatabaseCore6.Research
Imports GaldeLio.MyriadDatabaseCore6.AutoSchedule
Imports GaldeLio.MyriadDatabaseCore6.Scheduling
Imports GaldeLio.MyriadDatabaseCore6.SecurityLogging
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
