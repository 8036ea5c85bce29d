Imports System.Net.Http
Imports System.Threading.Tasks.Task
Imports System.Web.Http
Imports System.Web.Http.Description
Imports System.Web.Http.Results
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6.Connections.AuthorizedOpenApiConnections
Imports GaldeLio.MyriadDatabaseCore6.OnAirControl
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadPlayoutCore6.Connections.Api
Imports Newtonsoft.Json

Namespace Connections.Api

''' <summary>
''' Every endpoint requires an authenticated caller together with the API key check. The read
''' endpoints also accept user tokens, and the forwarding and shutdown endpoints require write
''' permission.
''' </summary>
Public Class StationController
  Inherits ApiController

  ''' <summary> Reads the On Air Controller Information for this workstation </summary>
  ''' <param name="stationId">The station ID for this station</param>
  <HttpGet, Authorize, AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
  Public Function ReadOnAirController(stationId As Integer) As OnAirControllerInformation

    ' A missing database reference means the database is offline, which is reported as 503 instead
    ' of an exception.
    If RemoteEditEngine.Current.InternalMyriadDatabase Is Nothing Then Throw New HttpResponseException(System.Net.HttpStatusCode.ServiceUnavailable)
    Return RemoteEditEngine.Current.InternalMyriadDatabase.ReadOnAirController(stationId, True)

  End Function

  ''' <summary>
  ''' Reads the Last Replication dates for various items
  ''' <para>These are</para>
  ''' <list type="bullet">
  ''' <item>The last time the primary database was contacted for replication</item>
  ''' <item>The last time the media was replicated from the primary database</item>
  ''' <item>The last time the local components attempted to replicate the schedule from the primary database</item>
  ''' <item>The last time the local components attempted to replicate the scheduled log from the primary database</item>
  ''' </list>
  ''' </summary>
  ''' <param name="stationId">The station ID for this station</param>
  ''' <returns>A Result that includes the times of each replication value</returns>
  ''' <remarks>
  ''' All values are returned in UTC time
  ''' <para>
  ''' If a value is not returned, the value is <see cref="Date.MinValue"/> in the database
  ''' </para>
  ''' </remarks>
  <HttpGet, Authorize, AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
  Public Function ReadLastReplicationDates(stationId As Integer) As LastReplicationDatesResult

    If RemoteEditEngine.Current.InternalMyriadDatabase Is Nothing Then Throw New HttpResponseException(System.Net.HttpStatusCode.ServiceUnavailable)

    Dim returnValue As LastReplicationDatesResult

    ' Any failure while reading the settings is reported through ReportError, and its message
    ' becomes the body of a 500 response.
    Try
      With RemoteEditEngine.Current.InternalMyriadDatabase

        returnValue = New LastReplicationDatesResult

        Dim valueToUse As Date = .DatabaseSettings.LastReplicationConnectUtc
        ' Only a date later than Date.MinValue is copied. An unset database value leaves that
        ' property at its default on the result instead of sending MinValue to the caller.
        If valueToUse > Date.MinValue Then
          returnValue.LastReplicationConnectionUtc = valueToUse
        End If

        valueToUse = .DatabaseSettings.LastMediaReplicationUtc
        If valueToUse > Date.MinValue Then
          returnValue.LastMediaReplicationUtc = valueToUse
        End If

        ' Max with 0 turns a negative station id into 0 before the settings lookup, so -3 reads
        ' the settings for station 0. The database-wide dates above do not depend on the station
        ' id at all.
        Dim stationSettings = .GetStationSettings(Max(stationId, 0), True)

        valueToUse = stationSettings.LastScheduleReplicationUtc
        If valueToUse > Date.MinValue Then
          returnValue.LastScheduleReplicationUtc = valueToUse
        End If

        valueToUse = stationSettings.LastScheduledLogReplicationUtc
        If valueToUse > Date.MinValue Then
          returnValue.LastScheduledLogReplicationUtc = valueToUse
        End If

      End With

    Catch ex As Exception
      ' ReportError returns the message text, and that text is used as the response body.
      Dim errorMessage As String = ReportError("finding the last replicated information", ex, True, False)
      Throw New HttpResponseException(New Net.Http.HttpResponseMessage(System.Net.HttpStatusCode.InternalServerError) With {.Content = New Net.Http.StringContent(errorMessage)})
    End Try

    ' This line is reached only on success, because the catch block always throws.
    Return returnValue

  End Function

  ''' <summary> Reads the Station Attributes for this workstation </summary>
  ''' <param name="stationId">The station ID for this station</param>
  ''' <param name="itemType">The item type to return, defaults to all types</param>
  ''' <param name="attributeType">The attribute type to return, default to all types</param>
  ''' <returns>A list of Station Attribute values</returns>
  ''' <remarks>This returns the base station attributes linked to the station, it does not return any attributes added from 'Insert attributes' tags</remarks>
  <HttpGet, Authorize, AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
  Public Async Function ReadStationAttributes(stationId As Integer,
                                              Optional itemType As MediaItemTypes = -1,
                                              Optional attributeType As AttributeTypeInfo.AttributesTypeEnum = -1) As Threading.Tasks.Task(Of ObjectResult(Of List(Of StationAttribute)))

    If RemoteEditEngine.Current.InternalMyriadDatabase Is Nothing Then Throw New HttpResponseException(System.Net.HttpStatusCode.ServiceUnavailable)

    Dim returnValue As ObjectResult(Of List(Of StationAttribute))

    ' Any failure in the async read surfaces here and is turned into a 500 with the reported
    ' message.
    Try
      With RemoteEditEngine.Current.InternalMyriadDatabase
        'Create the new result here rather than populate it in the function call, this means it is always
        'handled by this function
        Dim items = Await .ReadStationAttributesAsync(stationId, itemType, attributeType, True)
        returnValue = New ObjectResult(Of List(Of StationAttribute))(items)
      End With

    Catch ex As Exception
      Dim errorMessage As String = ReportError("finding the station attributes", ex, True, False)
      Throw New HttpResponseException(New Net.Http.HttpResponseMessage(System.Net.HttpStatusCode.InternalServerError) With {.Content = New Net.Http.StringContent(errorMessage)})
    End Try

    Return returnValue

  End Function

  ''' <summary> Reads the Active Station Attributes for this workstation </summary>
  ''' <param name="stationId">The station ID for this station</param>
  ''' <returns>A list of Station Attribute values</returns>
  ''' <remarks>
  ''' This returns the base station attributes linked to the station, it does not return any attributes added from 'Insert attributes' tags
  ''' </remarks>
  <HttpGet, Authorize, AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
  Public Async Function ReadActiveStationAttributes(stationId As Integer) As Threading.Tasks.Task(Of ObjectResult(Of List(Of MyriadDatabaseBase.AttributeType)))

    If RemoteEditEngine.Current.InternalMyriadDatabase Is Nothing Then Throw New HttpResponseException(System.Net.HttpStatusCode.ServiceUnavailable)

    Dim returnValue As ObjectResult(Of List(Of MyriadDatabaseBase.AttributeType))

    ' Failures in the async read are turned into a 500 carrying the reported message.
    Try
      With RemoteEditEngine.Current.InternalMyriadDatabase
        'Create the new result here rather than populate it in the function call, this means it is always handled by this function
        Dim items = Await .ReadActiveStationAttributesAsync(stationId, True)
        returnValue = New ObjectResult(Of List(Of MyriadDatabaseBase.AttributeType))(items)
      End With

    Catch ex As Exception
      Dim errorMessage As String = ReportError("reading the active station attributes", ex, True, False)
      Throw New HttpResponseException(New Net.Http.HttpResponseMessage(System.Net.HttpStatusCode.InternalServerError) With {.Content = New Net.Http.StringContent(errorMessage)})
    End Try

    Return returnValue

  End Function

  ''' <summary>
  ''' Read the Items List from the playout engine for the stationId provided
  ''' </summary>
  ''' <param name="stationId">The stationId to check</param>
  ''' <returns>The list of playing items for the station provided</returns>
  <HttpGet, Authorize, AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
  Public Async Function GetNowPlaying(stationId As Integer) As Task(Of ObjectResult(Of List(Of ProcessorBase.SimpleNowPlayingItem)))

    Try

      ' The lookup throws on its own failures, so readValues always holds a built address when it
      ' returns.
      Dim readValues = Await ReadPlayoutOpenAPIValues(stationId)

      If String.IsNullOrWhiteSpace(readValues.baseUrl) Then Throw New HttpResponseException(New Net.Http.HttpResponseMessage(System.Net.HttpStatusCode.NotFound))

      ' The path is added to the base address by plain concatenation, with no separator inserted.
      ' The base address and the path together have to produce a valid URL.
      Dim requestString = String.Concat(readValues.baseUrl, String.Format("OnAir/GetNowPlaying?stationId={0}", ToInvariantString(stationId)))
      Dim requestFromURI = New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Get, requestString)

      'Whether or not there are media API keys defined, just read the first one available for read ability
      If readValues.KeyInfo?.OpenApi?.ReadKeys?.FirstOrDefault?.Value > "" Then requestFromURI.Headers.Add("X-API-Key", readValues.KeyInfo.OpenApi.ReadKeys.FirstOrDefault?.Value)

      'Read the now playing items from ELVA
      Try
        ' All calls to the on-air location go through one shared HttpClient. The request message
        ' is built fresh for each call.
        Dim httpResponseMessage = Await WebUtilitiesShared.SharedHttpClient.SendAsync(requestFromURI)

        ' Any status outside the 2xx range throws here and is reported through the inner catch.
        httpResponseMessage.EnsureSuccessStatusCode()

        ' The on-air location's reply is deserialized into the same result type and handed back
        ' unchanged.
        Dim objResponse = Await httpResponseMessage.Content.ReadAsAsync(Of ObjectResult(Of List(Of ProcessorBase.SimpleNowPlayingItem)))

        Return objResponse

      Catch ex As Exception
        Dim errorMessage As String = ReportError("reading the now playing information from the OnAir location", ex, True, False)
        Throw New HttpResponseException(New Net.Http.HttpResponseMessage(System.Net.HttpStatusCode.InternalServerError) With {.Content = New Net.Http.StringContent(errorMessage)})
      End Try

    Catch ex As HttpResponseException
      Throw
    Catch ex As Exception
      Dim errorMessage As String = ReportError("finding the location of the OnAir location", ex, True, False)
      Throw New HttpResponseException(New Net.Http.HttpResponseMessage(System.Net.HttpStatusCode.InternalServerError) With {.Content = New Net.Http.StringContent(errorMessage)})
    End Try

  End Function

  ''' <summary>
  ''' Gets the status of the OnAir Controller provided for the station
  ''' </summary>
  ''' <param name="stationId">The stationId to check</param>
  ''' <returns>The status of the OnAir Controller application</returns>
  <HttpGet, Authorize, AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
  Public Async Function GetOnAirControllerStatus(stationId As Integer) As Task(Of PlayoutApplicationStatus)

    Try

      ' Lookup failures come back as exceptions, which the outer catch reports.
      Dim readValues = Await ReadPlayoutOpenAPIValues(stationId)

      If String.IsNullOrWhiteSpace(readValues.baseUrl) Then Throw New HttpResponseException(New Net.Http.HttpResponseMessage(System.Net.HttpStatusCode.NotFound))

      ' The base address is joined directly to this path, so it has to end in a form that makes a
      ' valid URL without a separator.
      Dim requestString = String.Concat(readValues.baseUrl, "Application/GetStatus")
      Dim requestFromURI = New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Get, requestString)

      'Whether or not there are media API keys defined, just read the first one available for read ability
      If readValues.KeyInfo?.OpenApi?.ReadKeys?.FirstOrDefault?.Value > "" Then requestFromURI.Headers.Add("X-API-Key", readValues.KeyInfo.OpenApi.ReadKeys.FirstOrDefault?.Value)

      'Read the application status from ELVA
      Try
        Dim httpResponseMessage = Await WebUtilitiesShared.SharedHttpClient.SendAsync(requestFromURI)

        httpResponseMessage.EnsureSuccessStatusCode()

        ' The controller's status is deserialized and returned as it is.
        Return Await httpResponseMessage.Content.ReadAsAsync(Of PlayoutApplicationStatus)

      Catch ex As Exception
        Dim errorMessage As String = ReportError("reading the now playing information from the OnAir location", ex, True, False)
        Throw New HttpResponseException(New Net.Http.HttpResponseMessage(System.Net.HttpStatusCode.InternalServerError) With {.Content = New Net.Http.StringContent(errorMessage)})
      End Try

    Catch ex As HttpResponseException
      Throw
    Catch ex As Exception
      Dim errorMessage As String = ReportError("finding the location of the OnAir location", ex, True, False)
      Throw New HttpResponseException(New Net.Http.HttpResponseMessage(System.Net.HttpStatusCode.InternalServerError) With {.Content = New Net.Http.StringContent(errorMessage)})
    End Try

  End Function

  ''' <summary>
  ''' Reads the Open API address and the API keys of the OnAir Controller location for the station
  ''' </summary>
  ''' <param name="stationId">The stationId to check</param>
  ''' <returns>The base url and the API key information of the OnAir Controller location</returns>
  ''' <remarks>
  ''' Raises an error that can be trapped by the calling function if the database is unavailable
  ''' or the OnAir Controller location cannot be found
  ''' </remarks>
  Private Shared Async Function ReadPlayoutOpenAPIValues(stationId As Integer) As Threading.Tasks.Task(Of ReadValues)

    ' ReadValues is a structure, so Nothing here is the default instance with baseUrl and KeyInfo
    ' both Nothing. It is replaced only once an address has been built.
    Dim returnValue As ReadValues = Nothing

    'Allow for when the Database is offline - in this case throw an error stating that the service is currently unavailable
    Dim db As MyriadDatabase = RemoteEditEngine.Current.InternalMyriadDatabase
    ' The database is checked before the try block, so a 503 is thrown here before the catch below
    ' is ever reached.
    If db Is Nothing Then Throw New HttpResponseException(Net.HttpStatusCode.ServiceUnavailable)

    Try

      'Find the on air location
      Dim onAirInfo As OnAirControllerInformation = RemoteEditEngine.Current.InternalMyriadDatabase.ReadOnAirController(stationId, True)
      ' No controller record for the station ends the lookup here, before any location read.
      If onAirInfo Is Nothing Then Throw New HttpResponseException(System.Net.HttpStatusCode.NoContent)

      ' A location id of zero or below means no on-air controller is assigned, so the resource
      ' text is sent as the response content.
      If onAirInfo.OnAirControllerLocationId <= 0 Then Throw New HttpResponseException(New Net.Http.HttpResponseMessage(System.Net.HttpStatusCode.NoContent) With {.Content = New Net.Http.StringContent(MyriadDatabaseCore6.My.Resources.RemoteResources.ThisStationDoesNotHaveAnOnAirControllerErrorText)})

      ' The location is read by the controller's location id. A missing location is treated as a
      ' server error, not as an absent controller.
      Dim onAirLocation = Await db.ReadLocationInfoAsync(onAirInfo.OnAirControllerLocationId, True)
      If onAirLocation Is Nothing Then Throw New HttpResponseException(Net.HttpStatusCode.InternalServerError)

      'Get the API address for this controller
      With onAirLocation

        Dim apiAddress As String
        ' A MyriadOnAir location gets its address from the playout engine endpoint helper. Every
        ' other software type uses the playout endpoint helper. Both start from the location's
        ' suggested network connection address.
        Select Case .SoftwareType
          Case LocationInfo.SoftwareTypeEnum.MyriadOnAir

            apiAddress = SharedFn.GetPlayoutEngineOpenApiEndpoint(Nothing, .GetSuggestedNetworkConnectionAddress, Nothing, False)

          Case Else
            apiAddress = SharedFn.GetPlayoutOpenApiEndpoint(.GetSuggestedNetworkConnectionAddress, Nothing, False)
        End Select

        ' KeyInfo may be Nothing here. Each caller uses null-conditional access and adds the
        ' X-API-Key header only when the first key has a non-empty value.
        returnValue = New ReadValues With {.baseUrl = apiAddress, .KeyInfo = onAirLocation.APIKeys}

      End With

    Catch ex As HttpResponseException
      Throw
    Catch ex As Exception
      Dim errorMessage As String = ReportError("finding the location of the OnAir location", ex, True, False)
      Throw New HttpResponseException(New Net.Http.HttpResponseMessage(System.Net.HttpStatusCode.InternalServerError) With {.Content = New Net.Http.StringContent(errorMessage)})
    End Try

    Return returnValue

  End Function

  ''' <summary>
  ''' Sends a request to reload specific settings within the Media Engine
  ''' </summary>
  ''' <param name="stationId">The stationId to send the request to</param>
  ''' <param name="settingsToReload">The list of settings to reload. If blank, all settings will be reloaded</param>
  ''' <returns>True if the request was successful, False if not</returns>
  <HttpPost, Authorize, AuthorizeByApiKey(NeedsWritePermission:=True), ApiExplorerSettings(IgnoreApi:=True)>
  Public Async Function RequestReloadMediaEngineSettings(stationId As Integer, settingsToReload As String) As Threading.Tasks.Task(Of BooleanResult)

    ' The settings list is logged exactly as received, next to the station id, before any lookup
    ' is made.
    RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Info, $"OpenAPI:RequestReloadMediaEngineSettings({stationId})", settingsToReload)

    Try

      ' Write-enabled endpoints use the same location lookup as the read endpoints.
      Dim readValues = Await ReadPlayoutOpenAPIValues(stationId)

      If String.IsNullOrWhiteSpace(readValues.baseUrl) Then Throw New HttpResponseException(New Net.Http.HttpResponseMessage(System.Net.HttpStatusCode.NotFound))

      Dim requestString = String.Concat(readValues.baseUrl, String.Format("Players/ReloadMediaEngineSettings?stationId={0}&settingsToReload={1}", ToInvariantString(stationId), Uri.EscapeDataString(If(settingsToReload, ""))))
      Dim requestFromURI = New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Post, requestString)

      'Whether or not there are media API keys defined, just read the first one available for write ability
      If readValues.KeyInfo?.OpenApi?.WriteKeys?.FirstOrDefault?.Value > "" Then requestFromURI.Headers.Add("X-API-Key", readValues.KeyInfo.OpenApi.WriteKeys.FirstOrDefault?.Value)

      'Attempt to send the request to the OnAir system API
      Try
        Dim httpResponseMessage = Await WebUtilitiesShared.SharedHttpClient.SendAsync(requestFromURI)

        httpResponseMessage.EnsureSuccessStatusCode()

        ' The BooleanResult from the on-air location is returned unchanged, so a False result
        ' still comes back with a success status.
        Return Await httpResponseMessage.Content.ReadAsAsync(Of BooleanResult)

      Catch ex As Exception
        Dim errorMessage As String = ReportError("sending the request to reload the Media Engine Settings to the OnAir location", ex, True, False)
        Throw New HttpResponseException(New Net.Http.HttpResponseMessage(System.Net.HttpStatusCode.InternalServerError) With {.Content = New Net.Http.StringContent(errorMessage)})
      End Try

    Catch ex As HttpResponseException
      Throw
    Catch ex As Exception
      Dim errorMessage As String = ReportError("finding the location of the OnAir location", ex, True, False)
      Throw New HttpResponseException(New Net.Http.HttpResponseMessage(System.Net.HttpStatusCode.InternalServerError) With {.Content = New Net.Http.StringContent(errorMessage)})
    End Try

  End Function

  ''' <summary>
  ''' Reads the Encoders State from the OnAir location of the station
  ''' </summary>
  ''' <param name="stationId">The station Id</param>
  ''' <returns>An ObjectResult returning the List of encoder states or an empty object if not found</returns>
  <HttpGet, Authorize, AuthorizeByApiKey(NeedsWritePermission:=False), ApiExplorerSettings(IgnoreApi:=True)>
  Public Async Function GetEncodersState(stationId As Integer) As Task(Of ObjectResult(Of List(Of String)))

    Try

      ' This endpoint is declared as a GET, but it sends the location's first write key.
      Dim readValues = Await ReadPlayoutOpenAPIValues(stationId)

      If String.IsNullOrWhiteSpace(readValues.baseUrl) Then Throw New HttpResponseException(New Net.Http.HttpResponseMessage(System.Net.HttpStatusCode.NotFound))

      Dim requestString = String.Concat(readValues.baseUrl, $"Players/GetEncodersState?stationId={ToInvariantString(stationId)}")
      Dim requestFromURI = New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Get, requestString)

      'Whether or not there are media API keys defined, just read the first one available for write ability
      If readValues.KeyInfo?.OpenApi?.WriteKeys?.FirstOrDefault?.Value > "" Then requestFromURI.Headers.Add("X-API-Key", readValues.KeyInfo.OpenApi.WriteKeys.FirstOrDefault?.Value)

      'Read the encoders state from the Media Engine
      Try
        Dim httpResponseMessage = Await WebUtilitiesShared.SharedHttpClient.SendAsync(requestFromURI)

        httpResponseMessage.EnsureSuccessStatusCode()

        ' The reply is deserialized as a list of strings and returned unchanged.
        Return Await httpResponseMessage.Content.ReadAsAsync(Of ObjectResult(Of List(Of String)))

      Catch ex As Exception
        Dim errorMessage As String = ReportError("sending the request to read the Encoders State from the OnAir location", ex, True, False)
        Throw New HttpResponseException(New Net.Http.HttpResponseMessage(System.Net.HttpStatusCode.InternalServerError) With {.Content = New Net.Http.StringContent(errorMessage)})
      End Try

    Catch ex As HttpResponseException
      Throw
    Catch ex As Exception
      Dim errorMessage As String = ReportError("finding the location of the OnAir location", ex, True, False)
      Throw New HttpResponseException(New Net.Http.HttpResponseMessage(System.Net.HttpStatusCode.InternalServerError) With {.Content = New Net.Http.StringContent(errorMessage)})
    End Try

  End Function

  ''' <remarks>
  ''' <seealso cref="GaldeLio.MyriadCoreGrpc6.ConnectToLiveEngineRequest"/>
  ''' </remarks>
  ''' <summary>
  ''' Posts a ConnectToLiveEngineRequest to the Elva system provided
  ''' </summary>
  ''' <param name="stationId">The stationId you want to send the request to</param>
  ''' <param name="request">The ConnectToLiveEngineRequest containing the parameters for the request</param>
  ''' <returns>The result returned by the OnAir location</returns>
  <HttpPost, Authorize, AuthorizeByApiKey(NeedsWritePermission:=True), ApiExplorerSettings(IgnoreApi:=True)>
  Public Async Function ConnectToLiveEngine(stationId As Integer, <FromBody()> request As ConnectToLiveEngineRequest) As Task(Of VoidResult)

    ' The whole request is serialized into the log entry, so every field of
    ' ConnectToLiveEngineRequest appears in the log.
    RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Info, $"OpenAPI:ConnectToLiveEngine({stationId})", JsonConvert.SerializeObject(request))

    Try

      Dim readValues = Await ReadPlayoutOpenAPIValues(stationId)

      ' An empty base URL means no usable address was built for the location, so nothing is
      ' posted.
      If String.IsNullOrWhiteSpace(readValues.baseUrl) Then Throw New HttpResponseException(New Net.Http.HttpResponseMessage(System.Net.HttpStatusCode.NotFound))

      ' Failures while building or posting the request are reported separately from failures in
      ' the location lookup.
      Try

        Using content = New MultipartFormDataContent

          '** switching Request to POST to pass the parameters in the request body
          Dim requestString = String.Concat(readValues.baseUrl, $"Players/ConnectToLiveEngine?stationId={ToInvariantString(stationId)}")

          'Serialize the request to a StringContent
          Using stringContent = New StringContent(JsonConvert.SerializeObject(request), System.Text.Encoding.UTF8, "application/json")

            'Whether or not there are media API keys defined, just read the first one available for write ability
            If readValues.KeyInfo?.OpenApi?.WriteKeys?.FirstOrDefault?.Value > "" Then stringContent.Headers.Add("X-API-Key", readValues.KeyInfo.OpenApi.WriteKeys.FirstOrDefault?.Value)

            'Add the serialized String Request to the Content Multipart/formdata
            content.Add(stringContent, "params")

            'Post the message to the remote server
            Using httpResponseMessage = Await HttpController.Instance.PostAsync(requestString, stringContent)

              'Make sure the response is successful
              httpResponseMessage.EnsureSuccessStatusCode()

              'Read the response and convert it to a VoidResult to return it to the calling party
              Return Await httpResponseMessage.Content.ReadAsAsync(Of VoidResult)

            End Using

          End Using

        End Using

      Catch ex As Exception
        Dim errorMessage As String = ReportError("sending the request to connect to the live engine to the OnAir location", ex, True, False)
        Throw New HttpResponseException(New Net.Http.HttpResponseMessage(System.Net.HttpStatusCode.InternalServerError) With {.Content = New Net.Http.StringContent(errorMessage)})
      End Try

    Catch ex As HttpResponseException
      Throw
    Catch ex As Exception
      Dim errorMessage As String = ReportError("finding the location of the OnAir location", ex, True, False)
      Throw New HttpResponseException(New Net.Http.HttpResponseMessage(System.Net.HttpStatusCode.InternalServerError) With {.Content = New Net.Http.StringContent(errorMessage)})
    End Try

  End Function

  ''' <summary>
  ''' Requests the specified application shuts down
  ''' </summary>
  ''' <param name="stationId">The station to request the application is shut down</param>
  ''' <param name="application">The application to shut down</param>
  ''' <returns>True if the request message was sent, False if not</returns>
  <HttpPost, Authorize, AuthorizeByApiKey(NeedsWritePermission:=True, AllowAccessViaUserToken:=True), ApiExplorerSettings(IgnoreApi:=True)>
  Public Async Function RequestApplicationShutdown(stationId As Integer, application As QueueStructure.QueueEnum) As Task(Of BooleanResult)

    ' TryCast gives Nothing when the identity is not a ClaimsIdentity. The permission checks below
    ' then do not run.
    Dim identity As Security.Claims.ClaimsIdentity = TryCast(User.Identity, Security.Claims.ClaimsIdentity)

    'Get the user permissions and check that the user is allowed to shutdown the application
    If identity IsNot Nothing Then
      Dim myriadUser As MyriadUser = GetValidatedUserInfo(identity)?.User?.GetAsMyriadUser
      If myriadUser Is Nothing Then
        ' A refusal comes back as a BooleanResult with a FailMessage, not as an HTTP error, so the
        ' caller has to inspect the result.
        Return New BooleanResult With {.FailMessage = Localisation.My.Resources.GeneralResources.UserNotAuthenticatedText}
      ElseIf Not myriadUser.IsSystemAccount AndAlso Not myriadUser.MyriadPermissions.General.CanEditDatabaseSettings AndAlso Not myriadUser.MyriadPermissions.General.CanEditApplicationSettings Then
        Return New BooleanResult With {.FailMessage = MyriadDatabaseCore6.My.Resources.DatabaseResources.UserDoesNotHavePermissionToEitherChangeDatabaseSettingsOrApplicationSettingsSoCannotRequestAnApplicationToShutdownText}
      End If
    End If

    RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Info, String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.OpenApiRequestApplicationShutdown01Text, stationId, application), "")

    Try

      ' The message queue is addressed by the application and by the station id as a string, so
      ' each station's application gets its own queue.
      Dim queue As New QueueStructure(application, CStr(stationId))
      ' The ShutdownMessage is only queued. A successful send does not mean the application has
      ' shut down yet.
      Dim response = Await RemoteEditEngine.Current.AzureMessagingProvider.SendQueueMessageAsync(queue, New ShutdownMessage, True)

      ' The result wraps the response from the send, so it reports whether the message was sent,
      ' not whether shutdown happened.
      Return New BooleanResult(response)

    Catch ex As Exception
      Dim errorMessage = ReportError(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.SendingRequestToShutdownRequestedApplicationForStationText, application, stationId), ex, True, False)
      Throw New HttpResponseException(New Net.Http.HttpResponseMessage(System.Net.HttpStatusCode.InternalServerError) With {.Content = New Net.Http.StringContent(errorMessage)})
    End Try

  End Function

  ''' <summary>
  ''' This carries the base address and the key set between the lookup and each forwarding method.
  ''' </summary>
  Private Structure ReadValues

    Public baseUrl As String
    Public KeyInfo As ApiKeyInformation

  End Structure

End Class

End Namespace
