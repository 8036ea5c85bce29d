' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (not served by any registry): the
' playout manager client, a small working client of a playout program's (part 001's) hub
' PlayoutManager on the served Microsoft.AspNet.SignalR.Client. It connects to the playout at the
' address it is given, signs in and selects the station, reads what the playout tells of it, and
' invokes the hub's members by name, answering with what the playout answers.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports Microsoft.AspNet.SignalR.Client

Namespace GaldeLio.MyriadPlayoutCore6.Connections.SignalR

    Partial Public Class PlayoutManagerClient

        ''' <summary>The hub the client talks to on the playout program.</summary>
        Public Const HubName As String = "PlayoutManager"
        ''' <summary>The port the playout program serves its hub and Web API on when the address names none.</summary>
        Public Const DefaultPort As Integer = 9180

        Private _Connection As HubConnection

        Public Property AuthenticationUsername As String
        Public Property AuthenticationPassword As String

        ''' <summary>The station the client selected on the playout.</summary>
        Public ReadOnly Property StationId As Integer

        ' What the playout told of its station when the client connected.
        Public Property RemoteStationInformation As StationInfo
        Public Property RemoteStationEnablerCodeInformation As Stations.StationEnablerCodeInfo
        Public Property MyriadStationSettings As StationSettings
        Public Property MyriadDatabaseSettings As DatabaseSettings
        Public Property QaeCurrentItems As QaeItems
        Public Property QaeState As QaeState
        Public Property SmartInfo As SmartInfoItem
        Public Property SmartInfoWeatherReport As Weather.WeatherReport
        Public Property SmartInfoTrafficReport As Traffic.TrafficReport
        ''' <summary>The playout's signed-in user, when the playout tells of one.</summary>
        Public Property CurrentUser As MyriadUser

        ''' <summary>The playout program's hub address: http://host:port/BrMyriadPlayoutEngine/v6/ (the address may carry its own ":port").</summary>
        Public Shared Function GetServiceAddress(serverAddress As String) As String
            Dim host = If(serverAddress, "").Trim().TrimEnd("/"c)
            If host.Contains("://") Then Return host & "/"
            If Not host.Contains(":") Then host &= ":" & DefaultPort
            Return $"http://{host}/BrMyriadPlayoutEngine/v6/"
        End Function

        ''' <summary>
        ''' Connects to the playout program's hub, signs in with the authentication user and selects
        ''' the station; then reads the station's information, settings and QAE items.
        ''' </summary>
        Public Async Function ConnectAsync(serverAddress As String, stationId As Integer, silentMode As Boolean) As Task(Of EnumResult(Of ConnectResultEnum))
            Await DisconnectAsync()
            Me.ServerAddress = serverAddress
            If String.IsNullOrWhiteSpace(serverAddress) Then Return Answer(ConnectResultEnum.MissingNetworkConnectionAddress)

            Dim connection As New HubConnection(GetServiceAddress(serverAddress))
            Dim proxy = connection.CreateHubProxy(HubName)
            Try
                Await connection.Start()
                Dim signedIn = Await proxy.Invoke(Of BooleanResult)("AuthenticateWithApplicationType", AuthenticationUsername, AuthenticationPassword, ApplicationType)
                If signedIn Is Nothing OrElse Not signedIn.Success Then
                    connection.Dispose()
                    Return Answer(ConnectResultEnum.AuthenticationFailed)
                End If
                Dim selected = Await proxy.Invoke(Of BooleanResult)("StationSelect", stationId)
                If selected Is Nothing OrElse Not selected.Success Then
                    connection.Dispose()
                    Return Answer(ConnectResultEnum.StationNotFound)
                End If
            Catch ex As Exception
                ___BRDebug.ReportError(Nothing, $"connecting to the playout at {serverAddress}", ex, silentMode, False)
                connection.Dispose()
                Return Answer(ConnectResultEnum.ConnectionFailed)
            End Try

            _Connection = connection
            _HubProxy = proxy
            _StationId = stationId
            _MediaEngineRemote = New MediaEngineRemote
            Try
                Await _MediaEngineRemote.ReadFromHubAsync(proxy)
            Catch ex As Exception
                ___BRDebug.ReportError(Nothing, $"reading the media engine of the playout at {serverAddress}", ex, True, False)
            End Try
            Await ReadStationAsync()
            Return Answer(ConnectResultEnum.Connected)
        End Function

        Private Shared Function Answer(result As ConnectResultEnum) As EnumResult(Of ConnectResultEnum)
            If result = ConnectResultEnum.Connected Then Return New EnumResult(Of ConnectResultEnum)(result)
            Return New EnumResult(Of ConnectResultEnum)(result, $"Not connected: {result}")
        End Function

        ''' <summary>Reads what the playout tells of the selected station; what it does not answer stays unset.</summary>
        Private Async Function ReadStationAsync() As Task
            RemoteStationInformation = (Await InvokeAsync(Of ObjectResult(Of StationInfo))("StationGetSelectedInformation"))?.Result
            MyriadStationSettings = (Await InvokeAsync(Of ObjectResult(Of StationSettings))("StationGetSelectedSettings"))?.Result
            MyriadDatabaseSettings = (Await InvokeAsync(Of ObjectResult(Of DatabaseSettings))("DatabaseGetSettings"))?.Result
            RemoteStationEnablerCodeInformation = (Await InvokeAsync(Of ObjectResult(Of Stations.StationEnablerCodeInfo))("StationGetSelectedEnablerCodeInfo"))?.Result
            QaeCurrentItems = (Await InvokeAsync(Of ObjectResult(Of QaeItems))("QaeGetCurrentItems"))?.Result
            SmartInfo = (Await InvokeAsync(Of ObjectResult(Of SmartInfoItem))("SmartInfoGetCurrentItem"))?.Result
            SmartInfoWeatherReport = (Await InvokeAsync(Of ObjectResult(Of Weather.WeatherReport))("SmartInfoGetCurrentWeather"))?.Result
            SmartInfoTrafficReport = (Await InvokeAsync(Of ObjectResult(Of Traffic.TrafficReport))("SmartInfoGetCurrentTraffic"))?.Result
            Await ReadRemoteSettingsAsync()
        End Function

        ''' <summary>Invokes a hub member by name; Nothing when not connected or when the playout answers an error.</summary>
        Private Async Function InvokeAsync(Of T)(method As String, ParamArray args As Object()) As Task(Of T)
            If HubProxy Is Nothing Then Return Nothing
            Try
                Return Await HubProxy.Invoke(Of T)(method, args)
            Catch ex As Exception
                ___BRDebug.ReportError(Nothing, $"calling {method} on the playout at {ServerAddress}", ex, True, False)
                Return Nothing
            End Try
        End Function

        Private Async Function InvokeBooleanAsync(method As String, ParamArray args As Object()) As Task(Of Boolean)
            Dim answer = Await InvokeAsync(Of BooleanResult)(method, args)
            Return answer IsNot Nothing AndAlso answer.Success
        End Function

        ''' <summary>The playout's answer; a failure saying so when it gives none.</summary>
        Private Async Function InvokeResultAsync(method As String, ParamArray args As Object()) As Task(Of BooleanResult)
            Dim answer = Await InvokeAsync(Of BooleanResult)(method, args)
            Return If(answer, New BooleanResult(False, $"The playout at {ServerAddress} did not answer {method}"))
        End Function

        Private Async Function InvokeIntegerAsync(method As String, ParamArray args As Object()) As Task(Of Integer)
            Dim answer = Await InvokeAsync(Of IntegerResult)(method, args)
            Return If(answer Is Nothing OrElse Not answer.Success, 0, answer.Result)
        End Function

        Public Overrides Async Function DisconnectAsync() As Task
            Dim connection = _Connection
            _Connection = Nothing
            _HubProxy = Nothing
            _MediaEngineRemote = Nothing
            If connection IsNot Nothing Then
                Try
                    connection.Stop(TimeSpan.FromSeconds(2))
                Catch ex As Exception
                    ___BRDebug.ReportError(Nothing, $"disconnecting from the playout at {ServerAddress}", ex, True, False)
                End Try
                connection.Dispose()
            End If
            Await MyBase.DisconnectAsync()
        End Function

        Public Async Function ChangeStationAsync(stationId As Integer) As Task(Of Boolean)
            If Not Await InvokeBooleanAsync("ChangeStation", stationId) Then Return False
            If Not Await InvokeBooleanAsync("StationSelect", stationId) Then Return False
            _StationId = stationId
            Await ReadStationAsync()
            Return True
        End Function

        Public Function QaeGoAsync() As Task(Of Boolean)
            Return InvokeBooleanAsync("QaeGo")
        End Function

        Public Function ChangeQaeModeAsync(mode As QaeModeEnum) As Task(Of Boolean)
            Return InvokeBooleanAsync("QaeChangeMode", mode)
        End Function

        Public Function ChangeQaeModeAsync(params As IQae.ChangeModeParams) As Task(Of Boolean)
            Return InvokeBooleanAsync("QaeChangeModeParams", params)
        End Function

        Public Function QaeRequestCueItemAsync(itemIndex As Integer) As Task(Of Boolean)
            Return InvokeBooleanAsync("QaeRequestCueItem", itemIndex)
        End Function

        Public Function QaeRequestPlayItemAsync(itemIndex As Integer, reason As QnxtAudioEngine.QaeGoReasonEnum) As Task(Of Boolean)
            Return InvokeBooleanAsync("QaeRequestPlayItem", itemIndex, reason)
        End Function

        Public Function QaeDumpItemAsync(itemIndex As Integer, dumpType As QaeBase.DumpTypeEnum) As Task(Of Boolean)
            Return InvokeBooleanAsync("QaeDumpItem", itemIndex, dumpType)
        End Function

        Public Function QaeToggleItemChainTypeAsync(itemIndex As Integer) As Task(Of Boolean)
            Return InvokeBooleanAsync("QaeToggleItemChainType", itemIndex)
        End Function

        Public Async Function GetOnAirControlStatusAsync() As Task(Of OnAirControl.StatusEnum)
            Dim answer = Await InvokeAsync(Of ObjectResult(Of OnAirControl.StatusEnum))("OnAirControlGetStatus")
            Return If(answer Is Nothing, Nothing, answer.Result)
        End Function

        Public Function RequestOnAirControlAsync() As Task(Of Boolean)
            Return InvokeBooleanAsync("OnAirControlRequest")
        End Function

        Public Function ReleaseOnAirControlAsync() As Task(Of Boolean)
            Return InvokeBooleanAsync("OnAirControlRelease")
        End Function

        Public Function FavouritesPlayItemAsync(favouriteIndex As Integer, mediaId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of Integer)
            Return InvokeIntegerAsync("FavouritesPlayItem", favouriteIndex, mediaId, playMode)
        End Function

        Public Function FavouritesCueItemAsync(favouriteIndex As Integer, mediaId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of Integer)
            Return InvokeIntegerAsync("FavouritesCueItem", favouriteIndex, mediaId, playMode)
        End Function

        Public Function FavouritesPlaySplitGroupAsync(groupId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of BooleanResult)
            Return InvokeResultAsync("FavouritesPlaySplitGroup", groupId, playMode)
        End Function

        Public Function FavouritesCueSplitGroupAsync(groupId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of BooleanResult)
            Return InvokeResultAsync("FavouritesCueSplitGroup", groupId, playMode)
        End Function

        Public Function FavouritesSetItemAsync(setType As DbCoreShared.FavouritesTypeEnum, title As String, favouriteIndex As Integer, mediaId As Integer) As Task(Of BooleanResult)
            Return InvokeResultAsync("FavouritesSetItem", setType, title, favouriteIndex, mediaId)
        End Function

    End Class

End Namespace
