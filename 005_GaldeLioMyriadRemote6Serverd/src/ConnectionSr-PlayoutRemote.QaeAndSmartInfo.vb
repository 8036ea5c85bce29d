' Serves calls from remote clients connected over SignalR. They can read the logged-in playout
' user, a media item's image bytes, the playout queue items and the smart info reports, and switch
' queue event delivery on or off. Each call except GetMachineName first looks up the caller's
' RemoteConnection by its SignalR connection id and refreshes its last-received time. It then
' reads values held on that connection's playout manager client, or for images queries its station
' database and the file system. Playout-backed calls return a result with a resource message when
' the playout client is absent or disconnected. Exceptions are logged and wrapped in the result,
' and most calls log entry and exit through the debug helper.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo
Imports GaldeLio.MyriadMediaEngineCore6.MediaImage

Partial Public Class ConnectionSr
	Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)

#Region "Credentials"

	''' <summary>
	''' Returns the user the playout manager client currently holds rather than querying a database.
	''' A missing client and a disconnected client both give a Nothing value, each with its own
	''' message, so the caller can tell a connection that was never opened from one that has
	''' dropped.
	''' </summary>
	Public Function GetCurrentUser() As ObjectResult(Of MyriadDatabaseCore6.MyriadUser) Implements MyriadPlayoutCore6.ICredentialsSr.GetCurrentUser
		___BRDebug.EnterMethod2(DebugMode.Serverd, "", "GetCurrentUser")

		Try
			'get the RemoteConnection
			Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)

			' The timestamp is refreshed before any playout check, so even a call that then fails
			' those checks still updates the connection's last-received time.
			conn.UpdateMessageReceivedDate()

			' Nothing here means no playout connection was opened for this session. It is checked
			' before IsConnected so that property is never read on a null reference.
			If conn.PlayoutRemoteManagerClient Is Nothing Then
				Return New ObjectResult(Of MyriadDatabaseCore6.MyriadUser)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
			End If

			Dim playoutManagerClient As MyriadPlayoutCore6.Connections.SignalR.PlayoutManagerClient = conn.PlayoutRemoteManagerClient

			If Not playoutManagerClient.IsConnected Then
				Return New ObjectResult(Of MyriadDatabaseCore6.MyriadUser)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
			End If

			Return New ObjectResult(Of MyriadDatabaseCore6.MyriadUser)(playoutManagerClient.CurrentUser)

		Catch ex As Exception
			' The same could-not-find-connection text is reported for any exception caught here,
			' including one raised after the lookup succeeded.
			___BRDebug.ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
			Return New ObjectResult(Of MyriadDatabaseCore6.MyriadUser)(ex)
		Finally
			___BRDebug.ExitMethod2(DebugMode.Serverd, "", "GetCurrentUser")
		End Try
	End Function

#End Region

#Region "Media"

	''' <summary>
	''' Returns the raw bytes of the first image listed for the media item. An empty result with no
	''' value and no error means no image: the list is empty, the first location is blank, or its
	''' file is not there. Only the first entry is tried, so a missing first file gives an empty
	''' result even when later entries exist.
	''' </summary>
	Public Function MediaReadImage(mediaId As Integer, imageType As MyriadMediaEngineCore6.MediaImage.ImageTypeEnum) As ObjectResult(Of Byte()) Implements MyriadRemote6.Core.IDatabaseSr.MediaReadImage
		___BRDebug.EnterMethod2(DebugMode.Serverd, "", "MediaReadImage")

		Try
			Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
			conn.UpdateMessageReceivedDate()

			' This call needs the station database, not the playout client, so only an open
			' database is checked.
			If conn.MyriadDatabase Is Nothing Then
				Return New ObjectResult(Of Byte())(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.NoOpenStationDatabaseText)
			End If

			Dim images As List(Of MyriadMediaEngineCore6.MediaImage) = conn.MyriadDatabase.Media.ReadItemImages(mediaId, True)

			If (images Is Nothing) OrElse (images.Count = 0) Then
				' Each early exit logs its reason here, and the Finally block then logs a second,
				' blank exit for the same call.
				___BRDebug.ExitMethod2(DebugMode.Serverd, "no image", "MediaReadImage")
				Return New ObjectResult(Of Byte())()
			End If

			' A location that is blank or only whitespace is treated the same as having no image.
			Dim imageFilePath As String = images(0).Location
			If String.IsNullOrWhiteSpace(imageFilePath) Then
				___BRDebug.ExitMethod2(DebugMode.Serverd, "no image", "MediaReadImage")
				Return New ObjectResult(Of Byte())()
			End If

			'this could take a few seconds ...
			If Not ___BRGeneral.CheckFileExists(imageFilePath) Then
				___BRDebug.ExitMethod2(DebugMode.Serverd, "no image", "MediaReadImage")
				Return New ObjectResult(Of Byte())()
			End If

			' Read failures such as an IO or access error are returned as the result's exception
			' without going through ReportError. Only failures outside this block are reported
			' with the connection message.
			Try
				Dim img As Byte() = IO.File.ReadAllBytes(imageFilePath)

				___BRDebug.ExitMethod2(DebugMode.Serverd, "returning image", "MediaReadImage")
				Return New ObjectResult(Of Byte())(img)
			Catch ex As Exception
				___BRDebug.ExitMethod2(DebugMode.Serverd, "failed to read image", "MediaReadImage")
				Return New ObjectResult(Of Byte())(ex)
			End Try

		Catch ex As Exception
			___BRDebug.ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
			Return New ObjectResult(Of Byte())(ex)

		Finally
			___BRDebug.ExitMethod2(DebugMode.Serverd, "", "MediaReadImage")
		End Try
	End Function

#End Region

#Region "Qae"

	''' <summary>
	''' Only sets the ReturnQAEEvents flag on this caller's connection and never touches the playout
	''' client. It therefore returns True even when no playout connection is open, and each
	''' connection holds its own flag.
	''' </summary>
	Public Function QaeStartEvents() As BooleanResult
		___BRDebug.EnterMethod2(DebugMode.Serverd, "", "QaeStartEvents")

		Try
			Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
			conn.UpdateMessageReceivedDate()
			conn.ReturnQAEEvents = True

			Return New BooleanResult(True)

		Catch ex As Exception
			___BRDebug.ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
			Return New BooleanResult(False, ex)

		Finally
			___BRDebug.ExitMethod2(DebugMode.Serverd, "", "QaeStartEvents")
		End Try
	End Function

	''' <summary>
	''' Clears the same per-connection flag. Calling it twice, or before QaeStartEvents, just leaves
	''' the flag False and still returns True.
	''' </summary>
	Public Function QaeStopEvents() As BooleanResult
		___BRDebug.EnterMethod2(DebugMode.Serverd, "", "QaeStopEvents")

		Try
			Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
			conn.UpdateMessageReceivedDate()
			conn.ReturnQAEEvents = False

			Return New BooleanResult(True)

		Catch ex As Exception
			___BRDebug.ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
			Return New BooleanResult(False, ex)

		Finally
			___BRDebug.ExitMethod2(DebugMode.Serverd, "", "QaeStopEvents")
		End Try
	End Function

	''' <summary>
	''' Returns the queue items currently held by the playout client, behind the same missing-client
	''' and disconnected guards as GetCurrentUser.
	''' </summary>
	Public Function QaeGetCurrentItems() As ObjectResult(Of MyriadPlayoutCore6.QaeItems)
		___BRDebug.EnterMethod2(DebugMode.Serverd, "", "QaeGetCurrentItems")

		Try
			'get the RemoteConnection
			Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)

			conn.UpdateMessageReceivedDate()

			If conn.PlayoutRemoteManagerClient Is Nothing Then
				Return New ObjectResult(Of MyriadPlayoutCore6.QaeItems)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
			End If

			Dim playoutManagerClient As MyriadPlayoutCore6.Connections.SignalR.PlayoutManagerClient = conn.PlayoutRemoteManagerClient

			If Not playoutManagerClient.IsConnected Then
				Return New ObjectResult(Of MyriadPlayoutCore6.QaeItems)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
			End If

			Return New ObjectResult(Of MyriadPlayoutCore6.QaeItems)(playoutManagerClient.QaeCurrentItems)

		Catch ex As Exception
			___BRDebug.ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
			Return New ObjectResult(Of MyriadPlayoutCore6.QaeItems)(ex)
		Finally
			___BRDebug.ExitMethod2(DebugMode.Serverd, "", "QaeGetCurrentItems")
		End Try
	End Function

#End Region

#Region "Smart Info"

	''' <summary>
	''' Returns the smart info item currently held by the playout client, with the same two guards
	''' and messages as the other playout-backed calls.
	''' </summary>
	Public Function SmartInfoGetCurrentItem() As ObjectResult(Of SmartInfoItem)
		___BRDebug.EnterMethod2(DebugMode.Serverd, "", "SmartInfoGetCurrentItem")

		Try
			'get the RemoteConnection
			Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)

			conn.UpdateMessageReceivedDate()

			If conn.PlayoutRemoteManagerClient Is Nothing Then
				Return New ObjectResult(Of SmartInfoItem)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
			End If

			Dim playoutManagerClient As MyriadPlayoutCore6.Connections.SignalR.PlayoutManagerClient = conn.PlayoutRemoteManagerClient

			If Not playoutManagerClient.IsConnected Then
				Return New ObjectResult(Of SmartInfoItem)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
			End If

			Return New ObjectResult(Of SmartInfoItem)(playoutManagerClient.SmartInfo)

		Catch ex As Exception
			___BRDebug.ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
			Return New ObjectResult(Of SmartInfoItem)(ex)
		Finally
			___BRDebug.ExitMethod2(DebugMode.Serverd, "", "SmartInfoGetCurrentItem")
		End Try
	End Function

	''' <summary>
	''' This method and the next two do not call EnterMethod2, so the debug trace shows only their
	''' exit from the Finally block.
	''' </summary>
	Public Function SmartInfoGetCurrentWeather() As ObjectResult(Of Weather.WeatherReport)
		Try
			'get the RemoteConnection
			Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)

			conn.UpdateMessageReceivedDate()

			If conn.PlayoutRemoteManagerClient Is Nothing Then
				Return New ObjectResult(Of Weather.WeatherReport)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
			End If

			Dim playoutManagerClient As MyriadPlayoutCore6.Connections.SignalR.PlayoutManagerClient = conn.PlayoutRemoteManagerClient

			If Not playoutManagerClient.IsConnected Then
				Return New ObjectResult(Of Weather.WeatherReport)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
			End If

			Return New ObjectResult(Of Weather.WeatherReport)(playoutManagerClient.SmartInfoWeatherReport)

		Catch ex As Exception
			___BRDebug.ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
			Return New ObjectResult(Of Weather.WeatherReport)(ex)
		Finally
			___BRDebug.ExitMethod2(DebugMode.Serverd, "", "SmartInfoGetCurrentWeather")
		End Try
	End Function

	''' <summary>
	''' Returns the traffic report held by the playout client, guarded the same way as the weather
	''' call.
	''' </summary>
	Public Function SmartInfoGetCurrentTraffic() As ObjectResult(Of Traffic.TrafficReport)
		Try
			'get the RemoteConnection
			Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)

			conn.UpdateMessageReceivedDate()

			If conn.PlayoutRemoteManagerClient Is Nothing Then
				Return New ObjectResult(Of Traffic.TrafficReport)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
			End If

			Dim playoutManagerClient As MyriadPlayoutCore6.Connections.SignalR.PlayoutManagerClient = conn.PlayoutRemoteManagerClient

			If Not playoutManagerClient.IsConnected Then
				Return New ObjectResult(Of Traffic.TrafficReport)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
			End If

			Return New ObjectResult(Of Traffic.TrafficReport)(playoutManagerClient.SmartInfoTrafficReport)

		Catch ex As Exception
			___BRDebug.ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
			Return New ObjectResult(Of Traffic.TrafficReport)(ex)
		Finally
			___BRDebug.ExitMethod2(DebugMode.Serverd, "", "SmartInfoGetCurrentTraffic")
		End Try
	End Function

	''' <summary>
	''' tabNumber picks which report property is returned, and only 1 is mapped. For example,
	''' tabNumber 2 or 0 passes both playout checks and then returns an empty result with no value
	''' and no error.
	''' </summary>
	Public Function SmartInfoGetCurrentCustomReport(tabNumber As Integer) As ObjectResult(Of Custom.CustomTabReport)
		Try
			'get the RemoteConnection
			Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)

			conn.UpdateMessageReceivedDate()

			If conn.PlayoutRemoteManagerClient Is Nothing Then
				Return New ObjectResult(Of Custom.CustomTabReport)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
			End If

			Dim playoutManagerClient As MyriadPlayoutCore6.Connections.SignalR.PlayoutManagerClient = conn.PlayoutRemoteManagerClient

			If Not playoutManagerClient.IsConnected Then
				Return New ObjectResult(Of Custom.CustomTabReport)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
			End If

			Select Case tabNumber
				'if you add more tabs, change this case statement and remember to do WHEN 1, 2, 3 etc for each one (doesn't automatically increment the CustomTabReport variable name)
				Case 1
					Return New ObjectResult(Of Custom.CustomTabReport)(playoutManagerClient.SmartInfoCustomTab1Report)
				Case Else
					Return New ObjectResult(Of Custom.CustomTabReport)()
			End Select

		Catch ex As Exception
			___BRDebug.ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
			Return New ObjectResult(Of Custom.CustomTabReport)(ex)
		Finally
			___BRDebug.ExitMethod2(DebugMode.Serverd, "", "SmartInfoGetCurrentCustomReport")
		End Try
	End Function
#End Region

	''' <summary>
	''' Does no connection lookup. It works for any caller, even one without a RemoteConnection, and
	''' leaves the last-received time untouched.
	''' </summary>
	Public Function GetMachineName() As StringResult
		Return New StringResult(Environment.MachineName)
	End Function

	''' <summary>
	''' Returns the profile name from the playout client's remote settings. When RemoteSettings is
	''' Nothing, the null-conditional yields Nothing, giving a StringResult with a Nothing value and
	''' no error.
	''' </summary>
	Public Function GetProfileName() As StringResult
		___BRDebug.EnterMethod2(DebugMode.Serverd, "", "GetProfileName")

		Try
			'get the RemoteConnection
			Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)

			conn.UpdateMessageReceivedDate()

			If conn.PlayoutRemoteManagerClient Is Nothing Then
				Return New StringResult(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
			End If

			Dim playoutManagerClient As MyriadPlayoutCore6.Connections.SignalR.PlayoutManagerClient = conn.PlayoutRemoteManagerClient

			If Not playoutManagerClient.IsConnected Then
				Return New StringResult(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
			End If

			' A failure while reading the settings is reported and handled here, so it does not
			' reach the outer catch with its connection message.
			Try
				Return New StringResult(playoutManagerClient.RemoteSettings?.ProfileName)
			Catch ex As Exception
				___BRDebug.ReportError("Requesting the Playout Application Version", ex, True)
				Return Nothing
			End Try

		Catch ex As Exception
			___BRDebug.ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
			Return New StringResult(Nothing, ex)
		Finally
			___BRDebug.ExitMethod2(DebugMode.Serverd, "", "GetProfileName")
		End Try
	End Function

End Class
