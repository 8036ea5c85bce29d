' Handles a remote request to save one station export configuration, taking the settings as loose
' JSON and returning an IntegerResult. The JSON is first turned into a concrete settings object,
' chosen by its ExportType value when the generic conversion gives nothing. Only then is the
' caller's connection checked for remote administration, a logged-in user, the database settings
' permission, an existing station and an enabler code with a remote feature. A Reference of 0
' inserts a new export and any other value updates the existing one. When the outcome's Result is
' -1, the write is logged and, if a messaging provider exists, a station-changed message is
' published.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Messaging
Imports GaldeLio.MyriadDatabaseCore6.StationExports
Imports GaldeLio.MyriadDatabaseCore6.StationExports.EncoDAD
Imports GaldeLio.MyriadDatabaseCore6.StationExports.GenericText
Imports GaldeLio.MyriadDatabaseCore6.StationExports.Myriad
Imports GaldeLio.MyriadDatabaseCore6.StationExports.Nexgen
Imports GaldeLio.MyriadDatabaseCore6.StationExports.PlayItLive
Imports GaldeLio.MyriadDatabaseCore6.StationExports.PlayoutONE
Imports GaldeLio.MyriadDatabaseCore6.StationExports.Rcs
Imports GaldeLio.MyriadDatabaseCore6.StationExports.StationPlaylist
Imports GaldeLio.MyriadDatabaseCore6.StationExports.mAirList
Imports GaldeLio.MyriadDatabaseCore6.StationExports.WideOrbit
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq


Partial Public Class ConnectionSr
  Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)

  Public Async Function WriteStationExportSettings(stationId As Integer, jExportSettings As JObject) As Threading.Tasks.Task(Of IntegerResult) Implements IStationSr.WriteStationExportSettings
    'writes to the database a list of export settings
    _DebugMode.EnterMethod

    Try
      Dim I As RemoteConnection

      ' The payload is checked before the connection or permissions are looked up, so a missing or
      ' malformed body is rejected even for callers who would fail authorisation.
      If jExportSettings Is Nothing Then
        Return New IntegerResult With {.FailMessage = PlayoutStringResources.NoStationExportSettingsWereSuppliedText}
      End If
      'just get the type of export settings to serialize the object type to
      'to save up further casting later on in the code
      Dim ExportSettings As IStationExportSettings = GetItemFromJObject(Of IStationExportSettings)(jExportSettings)
      ' If the generic conversion gives Nothing, the concrete class is picked by hand from the
      ' ExportType field.
      If ExportSettings Is Nothing Then
        Dim jExportType As JToken = jExportSettings.Item("ExportType")
        'Get the type

        If jExportType Is Nothing OrElse Not TypeOf (jExportType) Is JValue Then
          Return New IntegerResult With {.FailMessage = PlayoutStringResources.NoExporttypeWasSuppliedText}
        End If

        Dim ExportTypeEnum As StationExportTypeEnum
        ' TryParse takes either a member name or a numeric string. An undefined number such as
        ' "99999" still parses and is caught later by Case Else.
        If Not [Enum].TryParse(jExportType.ToString, ExportTypeEnum) Then
          Return New IntegerResult With {.FailMessage = PlayoutStringResources.InvalidExporttypeWasSuppliedText}
        End If

        ' With TypeNameHandling.None, any type name embedded in the JSON is ignored, so only the
        ' ExportType check below decides which class gets created.
        Dim Ser As New JsonSerializer With {.TypeNameHandling = TypeNameHandling.None}

        Select Case ExportTypeEnum
          Case StationExportTypeEnum.Myriad
            ExportSettings = jExportSettings.ToObject(Of MyriadDatabaseStationExportSettings)(Ser)
          Case StationExportTypeEnum.StationLogFile
            ExportSettings = jExportSettings.ToObject(Of MyriadMainLogFileStationExportSettings)(Ser)
          Case StationExportTypeEnum.MyriadAdvertsLogFile
            ExportSettings = jExportSettings.ToObject(Of MyriadAdvertLogFileStationExportSettings)(Ser)
          Case StationExportTypeEnum.EncoDad
            ExportSettings = jExportSettings.ToObject(Of EncoDADStationExportSettings)(Ser)
          Case StationExportTypeEnum.MairListHttp
            ExportSettings = jExportSettings.ToObject(Of mAirListPlaylistStationExportSettings)(Ser)
          Case StationExportTypeEnum.WideOrbit_AFR
            ExportSettings = jExportSettings.ToObject(Of WideOrbitAfrStationExportSettings)(Ser)
          Case StationExportTypeEnum.GenericTextFile ' 1010
            ExportSettings = jExportSettings.ToObject(Of GenericTextStationExportSettings)(Ser)
          Case StationExportTypeEnum.GenericTextFileNaturalMusic ' 1011
            ExportSettings = jExportSettings.ToObject(Of GenericTextNaturalMusicStationExportSettings)(Ser)
          Case StationExportTypeEnum.GenericTextFileMedia ' 1012
            ExportSettings = jExportSettings.ToObject(Of GenericTextMediaFieldOnlyStationExportSettings)(Ser)
          Case StationExportTypeEnum.GenericTextFileCsv ' 1015
            ExportSettings = jExportSettings.ToObject(Of GenericTextCsvStationExportSettings)(Ser)
          Case StationExportTypeEnum.GenericTextFileTsv ' 1016
            ExportSettings = jExportSettings.ToObject(Of GenericTextTsvStationExportSettings)(Ser)
          Case StationExportTypeEnum.GenericTextFilePipe ' 1017
            ExportSettings = jExportSettings.ToObject(Of GenericTextPipeStationExportSettings)(Ser)
          Case StationExportTypeEnum.Nexgen
            ExportSettings = jExportSettings.ToObject(Of NexgenStationExportSettings)(Ser)
          Case StationExportTypeEnum.PlayItLive
            ExportSettings = jExportSettings.ToObject(Of PlayItLiveStationExportSettings)(Ser)
          Case StationExportTypeEnum.PlayoutOneFiles
            ExportSettings = jExportSettings.ToObject(Of PlayoutONEStationExportSettings)(Ser)
          Case StationExportTypeEnum.PlayoutOneTraffic
            ExportSettings = jExportSettings.ToObject(Of PlayoutONETrafficStationExportSettings)(Ser)
          Case StationExportTypeEnum.RcsZettaAsciiCon ' 1092
            ExportSettings = jExportSettings.ToObject(Of RcsZettaAsciiConStationExportSettings)(Ser)
          Case StationExportTypeEnum.StationPlaylist
            ExportSettings = jExportSettings.ToObject(Of StationPlaylistStationExportSettings)(Ser)
          ' Any parsed value without a matching class is rejected here, so ExportSettings is never
          ' Nothing past this point on this path.
          Case Else
            Return New IntegerResult With {.FailMessage = PlayoutStringResources.UnsupportedExporttypeWasSuppliedText}
        End Select

        'must be a base object, or a non-supported type
      End If

      Dim RemoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

      I = RemoteConnection
      ' The received date is updated before any rejection, so refused requests still count as
      ' activity on the connection.
      I.UpdateMessageReceivedDate()

      If Not I.CanRemoteAdminister Then
        RemoteConnection.AddToLog(PlayoutStringResources.RejectedWriteStationExportRemoteAdministrationNotEnabledText, AppLogItemStruct.SourceTypeEnum.Admin, RemoteLogging.LoggingLevelEnum.Info)
        Return New IntegerResult With {.FailMessage = RemoteResources.RemoteAdminFeaturesNotEnabledErrorText}
      End If

      ' A missing user, permission set or general section anywhere in the chain is treated as not
      ' logged in.
      If I.MyriadUser?.MyriadPermissions?.General Is Nothing Then
        Return New IntegerResult With {.FailMessage = GeneralResources.NotLoggedInText}
      End If
      If Not I.MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
        _DebugMode.Append("Doesn't have CanEditDatabaseSettings permissions")
        Return New IntegerResult With {.FailMessage = PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText}
      End If

      ' The station record must exist, and it is reused later to name the station in the success
      ' log entry.
      Dim ReadStationResult As StationInfo = Await I.MyriadDatabase.ReadStationInfoAsync(stationId, True)
      If ReadStationResult Is Nothing Then
        _DebugMode.Append(String.Format("Station {0} does not exist", stationId))
        Return New IntegerResult With {.FailMessage = String.Format(PlayoutStringResources.StationValueDoesNotExistInThisDatabaseText, stationId)}
      End If

      Dim StationEnablerCodeInfo As StationEnablerCodeInfo = Await I.MyriadDatabase.ReadStationEnablerCodeAsync(stationId, True, False, True)
      ' The request is refused when no enabler code is found or when the Plus, Pro and News flags
      ' are all False; any one flag is enough to continue.
      If StationEnablerCodeInfo Is Nothing OrElse (Not StationEnablerCodeInfo.AnywherePlus And Not StationEnablerCodeInfo.AnywherePro And Not StationEnablerCodeInfo.AnywhereNews) Then
        RemoteConnection.AddToLog(PlayoutStringResources.RejectedWriteStationExportRemoteAdministrationNotEnabledInEnablerCodeText, AppLogItemStruct.SourceTypeEnum.Admin, RemoteLogging.LoggingLevelEnum.Info)
        Return New IntegerResult With {.FailMessage = RemoteResources.RemoteAdministrationFeaturesAreNotEnabledForThisStation}
      End If

      ' The stationId argument always overrides any station id carried inside the JSON body.
      ExportSettings.StationId = stationId


      Dim IntegerResultBase As IntegerResult
      ' Reference is the key for insert or update: 0 writes a new export, while a value such as 12
      ' rewrites export 12.
      If ExportSettings.Reference = 0 Then
        IntegerResultBase = Await RemoteConnection.MyriadDatabase.WriteNewStationExportAsync(ExportSettings)
      Else
        Dim ResultBase As BooleanResult = Await RemoteConnection.MyriadDatabase.WriteStationExportAsync(ExportSettings)
        ' An update counts as successful only when a result came back and IsSuccess approves it.
        ' The IntegerResult then carries the export's existing Reference.
        If ResultBase IsNot Nothing AndAlso CommonMethods.IsSuccess(ResultBase) Then
          IntegerResultBase = New IntegerResult(ExportSettings.Reference)
        Else
          ' On failure, the boolean outcome is wrapped so the caller gets the same IntegerResult
          ' shape as on the insert path.
          IntegerResultBase = New IntegerResult(ResultBase)
        End If
      End If

      ' The log and notification happen only when Result equals -1. A Nothing result makes the
      ' null-conditional comparison Nothing, which If treats as False.
      If IntegerResultBase?.Result = -1 Then
        RemoteConnection.AddToLog(String.Format(PlayoutStringResources.WrittenStationExportText, ReadStationResult.ToString), AppLogItemStruct.SourceTypeEnum.Admin, RemoteLogging.LoggingLevelEnum.Info)
        'Saved OK, notify it it should reload its data from the correct database
        If RemoteEditEngine.Current.AzureMessagingProvider Is Nothing Then
        Else
          ' The notification is skipped silently when no messaging provider is set. Otherwise a
          ' StationChanged topic carries a Stations settings message for this station, so
          ' listeners know to reload it.
          Dim Topic As New TopicStructure(GaldeLio.MyriadCore6.ServiceMessaging.TopicStructure.TopicEnum.StationChanged)

          Dim Message As New SettingsChangedMessage With {.SettingsType = SettingsChangedMessage.SettingsTypeEnum.Stations, .SettingsReference = stationId}

          Await RemoteEditEngine.Current.AzureMessagingProvider.SendTopicMessageAsync(Topic, Message)
        End If
      End If
      ' The final result, or an empty value when it is Nothing, goes to the debug trace before it
      ' is returned.
      _DebugMode.Append(String.Format("Result {0}", IntegerResultBase?.ToString()))
      Return IntegerResultBase
    Catch ex As Exception
      ' Any exception thrown after entry, including database or messaging failures, is reported
      ' with this fixed text. It is turned into a failed IntegerResult instead of reaching the
      ' SignalR client.
      Call $"couldn't find connection".ReportError(ex)
      Return New IntegerResult(ex)
    Finally

      ' Finally runs on every exit, including the early Returns, so each EnterMethod call is
      ' paired with an ExitMethod call.
      _DebugMode.ExitMethod
    End Try

  End Function


End Class
