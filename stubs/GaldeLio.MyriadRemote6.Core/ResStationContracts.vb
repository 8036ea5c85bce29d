' Stand-in for the maker's GaldeLio.MyriadRemote6.Core and GaldeLio.MyriadPlayoutCore6 libraries (not
' served by any registry): the members of the remote edit hub's contracts that part 005's station,
' OCP and remote playout pieces (ConnectionSr-Station*, -Ocp*, -PlayoutRemote*, -PlayoutManagers)
' implement, each with the signature of its implementation. Declarations only.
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
Imports GaldeLio.MyriadDatabaseCore6.StationExports
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections
Imports GaldeLio.MyriadDatabaseCore6.OCP.Outputs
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

Namespace GaldeLio.MyriadPlayoutCore6

    Partial Public Interface ICredentialsSr
        Function ReadCredential(reference As Integer) As System.Threading.Tasks.Task(Of ObjectResult(Of MyriadDatabaseCore6.Credentials.Credential))
    End Interface

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6

    Partial Public Interface IStationSr
        Function StationGetOpenStations() As Task(Of ObjectResult(Of List(Of StationInfo)))
        Function StationGetSelectedEnablerCodeInfo() As Task(Of ObjectResult(Of StationEnablerCodeInfo))
        Function ChangeStation(stationId As Integer) As Task(Of BooleanResult)
        Function ReadAvailableStationExportInfo(stationId As Integer) As Task(Of ObjectResult(Of List(Of IStationSr.AvailableStationExportInfo)))
        Function ReadStationExportSettings(reference As Integer) As Task(Of ObjectResult(Of IStationExportSettings))
        Function WriteStationExportSettings(stationId As Integer, jExportSettings As JObject) As Threading.Tasks.Task(Of IntegerResult)
        Function DeleteStationExportSettings(stationId As Integer, reference As Integer) As Task(Of BooleanResult)
        Function CreateStationExportLog(stationId As Integer, paramsJ As JObject) As Task(Of StringResult)
        Function ReadStationEnablerCodeInfo(stationId As Integer) As Threading.Tasks.Task(Of Common6.ObjectResult(Of Stations.StationEnablerCodeInfo))
        Function ReadAttributeTypesAsync() As Threading.Tasks.Task(Of Common6.ObjectResult(Of List(Of AttributeTypeInfo)))
        Function ReadStationAttributesAsync(stationId As Integer?, itemType As MediaItemTypes?, attributeType As Integer?) As Task(Of ObjectResult(Of List(Of StationAttribute)))
        Function ReadActiveStationAttributesAsync(stationId As Integer?) As Task(Of ObjectResult(Of List(Of MyriadDatabaseBase.AttributeType)))
        Function ReadActiveChildAttributesForParentAttributeAsync(stationId As Integer, itemType As MediaItemTypes, parentAttributeType As Integer, parentAttributeNumber As Integer, childAttributeType As Integer) As Task(Of ObjectResult(Of List(Of Integer)))
        Function ReadActiveChildAttributesForParentAttributeWithParams(params As ReadActiveChildAttributesParams) As Task(Of ObjectResult(Of List(Of Integer)))
        Function WriteStationAttributes(stationId As Integer, itemType As MediaItemTypes, attributeType As Integer, attributes As List(Of StationAttribute)) As Task(Of BooleanResult)
        Function WriteAllStationAttributes(stationId As Int32, allAttributes As List(Of StationAttribute), setLastModifiedDateUtc As Date) As Task(Of BooleanResult)
        Function ReadStationInfo(stationId As Integer) As Task(Of ObjectResult(Of StationInfo))
        Function WriteStationInfo(params As IStationSr.WriteStationInfoParams) As Task(Of ObjectResult(Of StationInfo))
        Function ValidateStationInfo(Params As IStationSr.ValidateStationInfoParams) As Task(Of ObjectResult(Of StationInfo))
        Function WriteStationSettings(settings As StationSettings) As Task(Of BooleanResult)
        Function WriteStationCredentials(stationId As Integer, params As IStationSr.WriteCredentialsParam) As Task(Of BooleanResult)
        Function ValidateStationCredentials(stationId As Integer, params As IStationSr.WriteCredentialsParam) As Task(Of ValidateStationCredentialsResult)
        Function GetFacebookPages(stationId As Integer, token As String) As Task(Of Common6.ObjectResult(Of Dictionary(Of String, String)))
        Function ReadSocialMediaLists(stationId As Integer, usingCredentials As CredentialsTypeEnum) As Task(Of ReadSocialMediaListsResult)
        Function ReadStationConnections(stationId As Integer) As Task(Of ObjectResult(Of List(Of SettingsBase)))
        Function ReadStations(stationType As StationInfo.StationTypeEnum?) As ObjectResult(Of List(Of StationInfo))
        Function ReadAllStations(stationType As StationInfo.StationTypeEnum?, isEnabled As Boolean?) As ObjectResult(Of List(Of StationInfo))
        Function ReadStationsWithParams(params As MyriadDatabaseBase.ReadStationsParams) As ObjectResult(Of List(Of StationInfo))
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IConnectionSr
        Function GetAvailableOCPOutputTypes(stationId As Integer) As Task(Of ObjectResult(Of List(Of OutputTypeSummaryInfo)))
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IOcpSr
        Function GetOCPTagsList() As Task(Of StringResult)
        Function OCPProcessString(stationId As Integer, stringEncoding As MyriadCore6.Ocp.OcpStringEncodingEnum, str As String) As Task(Of StringResult)
        Function GetOCPCurrentInfo(stationId As Integer, allItems As Boolean) As Task(Of ObjectResult(Of OcpCurrentInfo))
        Function UpdateOCPOutputs(stationId As Integer, forceUpdate As Boolean) As Task(Of BooleanResult)
        Function ReadOCPStationLogItems(logName As String) As Task(Of ObjectResult(Of List(Of GaldeLio.MyriadMediaEngineCore6.AppLogItemStruct)))
        Function ReadOCPOutputInfos(stationId As Integer) As Task(Of ObjectResult(Of List(Of OCPOutputInfo)))
        Function ReadOCPOutputSettings(reference As Integer) As Task(Of ObjectResult(Of OcpOutputSettingsBase))
        Function WriteOCPOutputSettings(stationId As Integer, reference As Integer, outputType As OCP.OutputTypeEnum, settings As Object) As Task(Of IntegerResult)
        Function WriteOCPOutputSettingsWithParams(stationId As Integer, reference As Integer, outputType As OutputTypeEnum, settings As Object, params As WriteOcpOutputParams) As Task(Of IntegerResult)
        Function DeleteOCPOutput(reference As Integer) As Task(Of BooleanResult)
        Function GetNewOCPOutputSettings(stationId As Integer, outputType As OCP.OutputTypeEnum, outputTypeReference As String) As Threading.Tasks.Task(Of ObjectResult(Of OcpOutputSettingsBase))
        Function ReadAvailableOCPStationLogs(stationName As String) As Threading.Tasks.Task(Of ObjectResult(Of List(Of String)))
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface ISessionSr
        Function Authenticate(username As String, passwordMd5 As String) As Task(Of BooleanResult)
        Function AuthenticateWithApplicationType(username As String, passwordMd5 As String, appType As ClientApplicationTypeEnum) As Task(Of BooleanResult)
        Function ReadStationExportsSettings(stationId As Integer, isEnabled As Boolean?, includeCredentials As Boolean) As Task(Of ObjectResult(Of List(Of IStationExportSettings)))
        Function CheckStationExportFormatsEntitlements(stationId As Integer) As Task(Of BooleanResult)
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IVoiceTracksSr
    End Interface

End Namespace
