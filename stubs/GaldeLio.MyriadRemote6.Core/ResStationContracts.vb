' Stand-in for the maker's GaldeLio.MyriadRemote6.Core and GaldeLio.MyriadPlayoutCore6 libraries (not
' served by any registry): the members of the remote edit hub's contracts that part 005's station,
' OCP and remote playout pieces (ConnectionSr-Station*, -Ocp*, -PlayoutRemote*, -PlayoutManagers)
' implement, each with the signature of its implementation. Declarations only.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadDatabaseCore6.StationExports
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections
Imports GaldeLio.MyriadDatabaseCore6.OCP.Outputs
Imports GaldeLio.MyriadMediaEngineCore6
Imports Newtonsoft.Json.Linq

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
