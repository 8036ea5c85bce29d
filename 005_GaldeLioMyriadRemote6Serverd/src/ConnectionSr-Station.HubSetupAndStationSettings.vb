' Answers station requests from remote clients over a SignalR hub. Most handlers follow the same
' path: they find the caller's remote connection from the SignalR connection id, mark that a
' message arrived, and pass the work to the connection's service instance or database. The
' outcome, or any exception, goes back inside a result wrapper so the client always gets a reply
' object. Several methods need no connection at all. They either build new, empty settings objects
' for a requested connection or export type, or return lists from shared static helpers.
Imports System.Web.Http.Description
Imports GaldeLio.Common6
Imports GaldeLio.Common6.IlmClient
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.MediaTranscode
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.Songs
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections
Imports GaldeLio.MyriadDatabaseCore6.StationTemplates
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Log.Exporters
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks


Partial Public Class ConnectionSr
  Inherits Microsoft.AspNet.SignalR.Hub(Of GaldeLio.MyriadRemote6.Core.ICallbackSr)
  Implements IConnectionSr, IVoiceTracksSr, IOcpSr, IStationSr, GaldeLio.MyriadRemote6.Core.News.INewsSr, INewsSr6, IImporterGroupsSr, ICredentialsSr, ISecuritySr, IFavouritesSr, IPlayHistorySr, IAnalysisSr, IReportsSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.ILogSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.IDirectorySr, GaldeLio.MyriadPlayoutCore6.Connections.RES.IMediaSr, ISessionSr, IDatabaseSr, IPlayoutManager, GaldeLio.MyriadPlayoutCore6.Connections.RES.IScheduleSr, ITasksSr

  ''' <summary>
  ''' Each hub instance gets its own ObjectWatcher, built around the instance itself and stored in
  ''' _Metrics.
  ''' </summary>
  Public Sub New()
    _Metrics = New ObjectWatcher(Me)
  End Sub


  ''' <summary>
  ''' Returns the last six characters of the id, or the whole id if it is shorter. Null or
  ''' whitespace gives "". For example, "abcdefgh12" (length 10) becomes Substring(4) = "efgh12",
  ''' and "abc" becomes Substring(0) = "abc".
  ''' </summary>
  Friend Function GetShortId(ByVal id As String) As String
    If String.IsNullOrWhiteSpace(id) Then Return ""

    Return id.Substring(id.Length - Math.Min(6, id.Length))
  End Function


  ''' <summary>
  ''' Logs the new connection's id and remote endpoint.
  ''' </summary>
  Public Overrides Function OnConnected() As Task

    ' Any failure while building the log line, such as GetRemoteEndpoint throwing, is swallowed.
    ' Logging therefore can never stop the connection from being accepted.
    Try
      ___BRDebug.Append($"ConnectionSR:OnConnected ConnectionID: {Context.ConnectionId} from {GetRemoteEndpoint().ToString}")

    Catch ex As Exception

    End Try

    ' Returning the base task lets SignalR carry on with its normal connect handling.
    Return MyBase.OnConnected()
  End Function

#Region "Station"

  ''' <summary> Gets the station settings. </summary>
  ''' <returns> The settings for this station. </returns>
  Public Function GetStationSettings(ByVal stationId As Integer) As ObjectResult(Of StationSettings) Implements IStationSr.GetStationSettings

    ' Paired with ExitMethod2 in the Finally block, so the trace exit is written on success, on
    ' early return and on exception alike.
    ___BRDebug.EnterMethod2()

    Try
      ' The caller's connection is keyed by the SignalR connection id. If the lookup throws, or
      ' yields Nothing so the next member access throws, the Catch reports it and returns a failed
      ' result.
      Dim Connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      Connection.UpdateMessageReceivedDate()

      ' If the service returns Nothing, the token-clearing lines below throw, and the client gets
      ' a failed result rather than an empty one.
      Dim StationSettings As StationSettings = Connection.ServiceInstance.GetStationSettings(stationId)

      ' Dropbox access and refresh tokens for both the main and advert log settings are blanked
      ' before the object is sent, so the client never receives them.
      StationSettings.MainLogs.DropboxToken = Nothing
      StationSettings.MainLogs.DropboxRefreshToken = Nothing
      StationSettings.AdvertLogs.DropboxToken = Nothing
      StationSettings.AdvertLogs.DropboxRefreshToken = Nothing

      ' Logged after the tokens are cleared, so the text is built from the stripped object.
      ___BRDebug.Append2(___BRDebug.DebugMode, $"Result: {StationSettings.ToString}")

      Return New ObjectResult(Of StationSettings)(StationSettings)

    Catch ex As Exception
      ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
      ' Building the result from the exception marks it as failed for the client.
      Return New ObjectResult(Of StationSettings)(ex)

    Finally
      ___BRDebug.ExitMethod2()

    End Try
  End Function


  ''' <summary>
  ''' Gives the client a new, empty settings object of the requested connection type to fill in.
  ''' Only EncoderApi, OcpApi and RemoteDatabase are handled. Any other value returns a result with
  ''' no object and a FailMessage.
  ''' </summary>
  Public Function GetNewStationConnection(ByVal connectionType As ConnectionTypeEnum) As ObjectResult(Of SettingsBase) Implements IStationSr.GetNewStationConnection

    Select Case connectionType
      Case ConnectionTypeEnum.EncoderApi
        Return New ObjectResult(Of SettingsBase)(New EncoderSettings)

      Case ConnectionTypeEnum.OcpApi
        Return New ObjectResult(Of SettingsBase)(New OcpSettings)

      Case ConnectionTypeEnum.RemoteDatabase
        Return New ObjectResult(Of SettingsBase)(New RemoteDatabaseSettings)

      Case Else
        Return New ObjectResult(Of SettingsBase)() With {.FailMessage = My.Resources.PlayoutStringResources.UnsupportedConnectionTypeText}

    End Select
  End Function


  ''' <summary>
  ''' Wraps the main-log export list from DbCoreShared. There is no connection lookup and no Try
  ''' block, so an exception here reaches SignalR rather than being turned into a failed result.
  ''' </summary>
  Public Function GetAvailableMainLogStationExportSettings(ByVal stationId As Integer) As ObjectResult(Of List(Of StationExports.IStationExportSettings)) Implements IStationSr.GetAvailableMainLogStationExportSettings


    Return New ObjectResult(Of List(Of StationExports.IStationExportSettings))(DbCoreShared.GetAvailableMainLogStationExports())

  End Function


  ''' <summary>
  ''' Same as the main-log version, but returns the advert-log export list.
  ''' </summary>
  Public Function GetAvailableAdvertLogStationExportSettings(ByVal stationId As Integer) As ObjectResult(Of List(Of StationExports.IStationExportSettings)) Implements IStationSr.GetAvailableAdvertLogStationExportSettings

    Return New ObjectResult(Of List(Of StationExports.IStationExportSettings))(DbCoreShared.GetAvailableAdvertLogStationExports())

  End Function


  ''' <summary>
  ''' Maps each export type to a new, empty settings instance of its own class. For example,
  ''' GenericTextCsv gives a GenericTextCsvStationExportSettings, and GenericTextTsv gives a
  ''' separate Tsv class. Types without a Case fall to Case Else, which returns a FailMessage from
  ''' DatabaseResources.
  ''' </summary>
  Public Function GetNewStationExportSettings(ByVal exportType As StationExports.StationExportTypeEnum) As ObjectResult(Of StationExports.IStationExportSettings) Implements IStationSr.GetNewStationExportSettings

    Select Case exportType
      Case StationExports.StationExportTypeEnum.MyriadDatabase
        Return New ObjectResult(Of StationExports.IStationExportSettings)(New StationExports.Myriad.MyriadDatabaseStationExportSettings)

      Case StationExports.StationExportTypeEnum.MyriadMainLogFile
        Return New ObjectResult(Of StationExports.IStationExportSettings)(New StationExports.Myriad.MyriadMainLogFileStationExportSettings)

      Case StationExports.StationExportTypeEnum.MyriadAdvertLogFile
        Return New ObjectResult(Of StationExports.IStationExportSettings)(New StationExports.Myriad.MyriadAdvertLogFileStationExportSettings)

      Case StationExports.StationExportTypeEnum.EncoDAD
        Return New ObjectResult(Of StationExports.IStationExportSettings)(New StationExports.EncoDAD.EncoDADStationExportSettings)

      Case StationExports.StationExportTypeEnum.MAirList
        Return New ObjectResult(Of StationExports.IStationExportSettings)(New StationExports.mAirList.mAirListPlaylistStationExportSettings)

      Case StationExports.StationExportTypeEnum.WideOrbitApi
        Return New ObjectResult(Of StationExports.IStationExportSettings)(New StationExports.WideOrbit.WideOrbitAfrStationExportSettings)

      Case StationExports.StationExportTypeEnum.GenericTextStandard
        Return New ObjectResult(Of StationExports.IStationExportSettings)(New StationExports.GenericText.GenericTextStationExportSettings)

      Case StationExports.StationExportTypeEnum.GenericTextNaturalMusic
        Return New ObjectResult(Of StationExports.IStationExportSettings)(New StationExports.GenericText.GenericTextNaturalMusicStationExportSettings)

      Case StationExports.StationExportTypeEnum.GenericTextMediaFieldsOnly
        Return New ObjectResult(Of StationExports.IStationExportSettings)(New StationExports.GenericText.GenericTextMediaFieldOnlyStationExportSettings)

      Case StationExports.StationExportTypeEnum.GenericTextCsv
        Return New ObjectResult(Of StationExports.IStationExportSettings)(New StationExports.GenericText.GenericTextCsvStationExportSettings)

      Case StationExports.StationExportTypeEnum.GenericTextTsv
        Return New ObjectResult(Of StationExports.IStationExportSettings)(New StationExports.GenericText.GenericTextTsvStationExportSettings)

      Case StationExports.StationExportTypeEnum.GenericTextPipe
        Return New ObjectResult(Of StationExports.IStationExportSettings)(New StationExports.GenericText.GenericTextPipeStationExportSettings)

      Case StationExports.StationExportTypeEnum.NexGen
        Return New ObjectResult(Of StationExports.IStationExportSettings)(New StationExports.Nexgen.NexgenStationExportSettings)

      Case StationExports.StationExportTypeEnum.PlayItLive
        Return New ObjectResult(Of StationExports.IStationExportSettings)(New StationExports.PlayItLive.PlayItLiveStationExportSettings)

      Case StationExports.StationExportTypeEnum.PlayoutOneMusicLog
        Return New ObjectResult(Of StationExports.IStationExportSettings)(New StationExports.PlayoutONE.PlayoutONEStationExportSettings)

      Case StationExports.StationExportTypeEnum.PlayoutOneTrafficLog
        Return New ObjectResult(Of StationExports.IStationExportSettings)(New StationExports.PlayoutONE.PlayoutONETrafficStationExportSettings)

      Case StationExports.StationExportTypeEnum.RcsZettaAsciiCon
        Return New ObjectResult(Of StationExports.IStationExportSettings)(New StationExports.Rcs.RcsZettaAsciiConStationExportSettings)

      Case StationExports.StationExportTypeEnum.StationPlaylist
        Return New ObjectResult(Of StationExports.IStationExportSettings)(New StationExports.StationPlaylist.StationPlaylistStationExportSettings)

      Case Else
        Return New ObjectResult(Of StationExports.IStationExportSettings)() With {.FailMessage = My.Resources.DatabaseResources.UnsupportedExportTypeText}

    End Select
  End Function


#Region "Station Attributes"

  ''' <summary>
  ''' Fetches one attribute through the service instance.
  ''' </summary>
  Public Function GetStationAttribute(stationId As Integer, itemType As MediaItemTypes, attributeType As Integer, attributeNumber As Integer) As ObjectResult(Of StationAttribute) Implements IStationSr.GetStationAttribute


    ___BRDebug.EnterMethod2()

    Try
      Dim Connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      Connection.UpdateMessageReceivedDate()

      Dim Result As StationAttribute = Connection.ServiceInstance.GetStationAttribute(stationId, itemType, attributeType, attributeNumber)

      ' A Nothing result is still wrapped and returned as a success. The log records only whether
      ' an attribute was found.
      ___BRDebug.Append2(___BRDebug.DebugMode, $"Result: {(Result IsNot Nothing).ToString}")

      Return New ObjectResult(Of StationAttribute)(Result)

    Catch ex As Exception
      ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
      Return New ObjectResult(Of StationAttribute)(ex)

    Finally
      ___BRDebug.ExitMethod2()

    End Try
  End Function


  ''' <summary>
  ''' Each filter may be omitted. A missing station or attribute type becomes -1, and a missing item
  ''' type becomes MediaItemTypes.All. The attribute type is converted to AttributesTypeEnum before
  ''' the database call.
  ''' </summary>
  Public Function ReadStationAttributesSync(stationId As Integer?,
                                            itemType As MediaItemTypes?, attributeType As Integer?) As ObjectResult(Of List(Of StationAttribute)) Implements IStationSr.ReadStationAttributesSync
    ___BRDebug.EnterMethod2()

    Try

      Dim Connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      Connection.UpdateMessageReceivedDate()

      ' Writes a medium-level Database entry to the connection's own log before the read starts.
      Connection.AddToLog(My.Resources.DatabaseResources.ReadingStationAttributesText, AppLogItemStruct.SourceTypeEnum.Database, RemoteLogging.LoggingLevelEnum.Medium)

      Dim Result As List(Of StationAttribute) = Connection.MyriadDatabase.ReadStationAttributes(stationId.GetValueOrDefault(-1), If(itemType, MediaItemTypes.All), CType(attributeType.GetValueOrDefault(-1), AttributeTypeInfo.AttributesTypeEnum), True)

      ' Clients that do not support multiple attributes only get Artist and Song attributes. For
      ' example, a result holding one Artist, one Song and one attribute of any other type shrinks
      ' to the first two. A Nothing or empty result skips the filter and is returned as it is.
      If Result IsNot Nothing AndAlso (Result.Count > 0) AndAlso Not Connection.ClientSupportsMultipleAttributes Then
        Result = Result.Where(Function(r) r.AttributeType = AttributeTypeInfo.AttributesTypeEnum.ArtistAttribute OrElse r.AttributeType = AttributeTypeInfo.AttributesTypeEnum.SongAttribute).ToList
      End If

      Return New ObjectResult(Of List(Of StationAttribute))(Result)

    Catch ex As Exception
      ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
      Return New ObjectResult(Of List(Of StationAttribute))(ex)

    Finally
      ___BRDebug.ExitMethod2()

    End Try
  End Function

  ''' <summary>
  ''' Returns the date the database reports as the last change to station attributes, so a client
  ''' can tell whether its cached attributes are out of date.
  ''' </summary>
  Public Function ReadStationAttributesLastModifiedDate() As DateTimeResult Implements IStationSr.ReadStationAttributesLastModifiedDate

    ___BRDebug.EnterMethod2()

    Try
      Dim Connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      Connection.UpdateMessageReceivedDate()

      Dim Result As DateTime = Connection.MyriadDatabase.ReadStationAttributesLastModifiedDate()

      ___BRDebug.Append2(___BRDebug.DebugMode, $"Result: {Result.ToString}")
      Return New DateTimeResult(Result)

    Catch ex As Exception
      ' Unlike the other handlers, this one copies the text returned by ReportError into
      ' FailMessage, so the client sees the reported error text.
      Dim ErrorText As String = ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
      Return New DateTimeResult(ex) With {.FailMessage = ErrorText}

    Finally
      ___BRDebug.ExitMethod2()

    End Try
  End Function

#Region "Statistics"

  ''' <summary>
  ''' The database already returns an ObjectResult, which is passed through unchanged.
  ''' forceUpdateStats goes straight to the database call.
  ''' </summary>
  Public Function ReadAllStationCharacteristicStats(ByVal stationId As Integer, forceUpdateStats As Boolean) As ObjectResult(Of MyriadDatabase.StationAttributeStats) Implements IStationSr.ReadAllStationCharacteristicStats
    ___BRDebug.EnterMethod2()

    Try
      Dim Connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      Connection.UpdateMessageReceivedDate()

      Dim Result As ObjectResult(Of MyriadDatabase.StationAttributeStats) = Connection.MyriadDatabase.GetAllStationCharacteristicStats(stationId, forceUpdateStats)
      ' Only a Nothing result is replaced, here by a failed result carrying the no-stats-found
      ' text. A non-null result is returned as it is, whether it succeeded or failed.
      If Result IsNot Nothing Then Return Result

      Return New ObjectResult(Of MyriadDatabase.StationAttributeStats)(New Exception(My.Resources.PlayoutStringResources.NoStatsFoundText))

    Catch ex As Exception
      ' Uses a literal message, where the sibling handlers use the resource text.
      ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
      Return New ObjectResult(Of MyriadDatabase.StationAttributeStats)(ex)

    Finally
      ___BRDebug.ExitMethod2()

    End Try
  End Function

#End Region

  ''' <summary>
  ''' Counts the items of the given type that use one station attribute number.
  ''' </summary>
  Public Function ReadItemCountUsingStationAttribute(stationId As Integer, itemType As MediaItemTypes, attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeNumber As Integer) As IntegerResult Implements IStationSr.ReadItemCountUsingStationAttribute
    ___BRDebug.EnterMethod2()

    Try
      Dim Connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      Connection.UpdateMessageReceivedDate()

      ' A negative stationId means the caller's own station. For example, -1 becomes
      ' Connection.StationId before the count.
      If stationId < 0 Then stationId = Connection.StationId

      Dim Result As Integer = Connection.MyriadDatabase.ReadItemCountUsingStationAttribute(stationId, itemType, attributeType, attributeNumber, True)

      ___BRDebug.Append2(___BRDebug.DebugMode, $"Result: {Result.ToString}")
      Return New IntegerResult(Result)

    Catch ex As Exception
      ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
      Return New IntegerResult(ex)

    Finally
      ___BRDebug.ExitMethod2()

    End Try
  End Function

#End Region

#End Region

#Region "MyriadTasks"

  ''' <summary>
  ''' Returns the replacement tags for task strings straight from MyriadTaskStorage. There is no
  ''' connection lookup and no Try block, so any exception goes back through SignalR unwrapped.
  ''' </summary>
  Public Function GetMyriadTaskStringReplacementTags(ByVal params As MyriadTaskStorage.GetTaskStringReplacementsParams) As ObjectResult(Of List(Of CoreClasses.HeaderWithReference)) Implements ITasksSr.GetMyriadTaskStringReplacementTags

    Dim Result As List(Of CoreClasses.HeaderWithReference) = MyriadTaskStorage.GetTaskStringReplacements(params)

    Return New ObjectResult(Of List(Of CoreClasses.HeaderWithReference))(Result)
  End Function

#End Region '* MyriadTasks

End Class
