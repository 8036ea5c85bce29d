Imports System.IO
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadDatabaseCore6.OnAirControl
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.OCP.Outputs
Imports GaldeLio.MyriadRemote6.Serverd.My
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr

	''' <summary>
	''' Builds OCP output settings from an INI file. It returns Nothing when the file is missing,
	''' when General/Type does not parse, or when the type is None or anything other than Serial or
	''' Network. Both Serial and Network are passed with the same flag to the shared settings
	''' factory, which reads the rest of the file.
	''' </summary>
	Private Shared Function CreateFromFile(filename As String) As OcpOutputSettingsBase
		If (Not File.Exists(filename)) Then
			Return Nothing
		End If

		Dim IniFile As New cINIFile(filename)
		With IniFile
			Dim OutputType As OutputTypeEnum
			' A missing Type key yields "-1". Enum.TryParse accepts numeric strings even when they
			' are not defined values, so "-1" parses successfully and then falls through to Case
			' Else, returning Nothing. Names such as "Serial" parse as well.
			If (Not [Enum].TryParse(Of OutputTypeEnum)(.ReadString("General", "Type", CStr(-1)), OutputType)) Then
				Return Nothing
			End If

			Select Case OutputType
				Case OutputTypeEnum.None
					Return Nothing

				Case OutputTypeEnum.Serial
					Return OcpShared.CreateSettingsFromFile(OutputType, IniFile, True)

				Case OutputTypeEnum.Network
					Return OcpShared.CreateSettingsFromFile(OutputType, IniFile, True)

				Case Else
					Return Nothing
			End Select
		End With
	End Function

#Region "IRESSr/IPlayoutRemoteSr"
	''' <summary>
	''' Looks up the on-air controller for the station bound to this connection. A StationId below
	''' zero means no station is open, and the caller gets an empty result with a message rather
	''' than an error.
	''' </summary>
	Public Function ReadOnAirControllerInformation() As ObjectResult(Of OnAirControllerInformation) Implements IConnectionSr.ReadOnAirControllerInformation
		Const DebugThisRoutine As DebugMode = DebugMode.Enabled
		___BRDebug.EnterMethod2(DebugThisRoutine)

		Try
			Dim ConnectionToUse As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			ConnectionToUse.UpdateMessageReceivedDate()

			If (ConnectionToUse.StationId < 0) Then
				Return New ObjectResult(Of OnAirControllerInformation)(Nothing, RESStringResources.NoOpenStationDatabaseText)
			End If

			' The result may be Nothing when the station has no controller. It is still returned
			' as a successful result holding Nothing.
			Dim AllInformation = ConnectionToUse.MyriadDatabase.ReadOnAirController(ConnectionToUse.StationId, True)
			' The If guard keeps ToString from being called on Nothing while logging.
			___BRDebug.Append2(___BRDebug.DebugMode, $"Result: {If(AllInformation Is Nothing, "No on-air controller", AllInformation.ToString())}")

			Return New ObjectResult(Of OnAirControllerInformation)(AllInformation)

		Catch e As Exception
			___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, e, True, False)
			Return New ObjectResult(Of OnAirControllerInformation)(e)

		Finally
			___BRDebug.ExitMethod2(DebugThisRoutine)
		End Try
	End Function

#End Region

#Region "Playout Manager"

	''' <summary>
	''' Gives two distinct messages: one when no playout client was ever opened and one when a
	''' client exists but is not connected. Only a connected client's RemoteSettings are returned.
	''' </summary>
	Public Function GetSettings() As ObjectResult(Of IPlayoutManager.Settings) Implements IPlayoutManager.GetSettings
		Const DebugThisRoutine As DebugMode = DebugMode.Enabled
		___BRDebug.EnterMethod2(DebugThisRoutine)

		Try
			Dim ConnectionToUse As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			ConnectionToUse.UpdateMessageReceivedDate()

			If (ConnectionToUse.PlayoutRemoteManagerClient Is Nothing) Then
				Return New ObjectResult(Of IPlayoutManager.Settings)(Nothing, PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
			End If

			With ConnectionToUse.PlayoutRemoteManagerClient
				If (Not .IsConnected) Then
					Return New ObjectResult(Of IPlayoutManager.Settings)(Nothing, PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
				End If

				Return New ObjectResult(Of IPlayoutManager.Settings)(.RemoteSettings)
			End With

		Catch e As Exception
			___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, e, True, False)
			Return New ObjectResult(Of IPlayoutManager.Settings)(e)

		Finally
			___BRDebug.ExitMethod2(DebugThisRoutine)
		End Try
	End Function

#End Region

#Region "IDatabaseSr"

	''' <summary>
	''' MyriadDatabase is used without a Nothing check. If no database is open, the exception is
	''' caught and returned inside the result.
	''' </summary>
	Public Function DatabaseGetDescription() As ObjectResult(Of DatabaseDescription) Implements IDatabaseSr.DatabaseGetDescription
		Const DebugThisRoutine As DebugMode = DebugMode.Enabled
		___BRDebug.EnterMethod2(DebugThisRoutine)

		Try
			Dim ConnectionToUse As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			ConnectionToUse.UpdateMessageReceivedDate()

			' Playout database is a sub-class of the general database, so we just use this...
			Return New ObjectResult(Of DatabaseDescription)(ConnectionToUse.MyriadDatabase.DatabaseDescription)

		Catch e As Exception
			___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, e, True, False)
			Return New ObjectResult(Of DatabaseDescription)(e)

		Finally
			___BRDebug.ExitMethod2(DebugThisRoutine)
		End Try
	End Function


	''' <summary>
	''' Unlike DatabaseGetDescription, this checks for an open database first and returns a message
	''' instead of relying on the exception path.
	''' </summary>
	Public Function DatabaseGetSettings() As ObjectResult(Of DatabaseSettings) Implements IDatabaseSr.DatabaseGetSettings
		Const DebugThisRoutine As DebugMode = DebugMode.Enabled
		___BRDebug.EnterMethod2(DebugThisRoutine)

		Try
			Dim ConnectionToUse As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

			With ConnectionToUse
				.UpdateMessageReceivedDate()

				If (.MyriadDatabase Is Nothing) Then
					Return New ObjectResult(Of DatabaseSettings)(Nothing, RESStringResources.NoOpenStationDatabaseText)
				End If

				Dim Settings As DatabaseSettings = ConnectionToUse.MyriadDatabase.DatabaseSettings
				Return New ObjectResult(Of DatabaseSettings)(Settings)
			End With

		Catch e As Exception
			___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, e, True, False)
			Return New ObjectResult(Of DatabaseSettings)(e)

		Finally
			___BRDebug.ExitMethod2(DebugThisRoutine)
		End Try
	End Function

#End Region

#Region "ProjectSr"

	''' <summary>
	''' Always refuses, whatever stationId is passed. The station is fixed by the connection rather
	''' than chosen through this call.
	''' </summary>
	Function StationSelect(stationId As Integer) As BooleanResult Implements IStationSr.StationSelect
		Return New BooleanResult(False, PlayoutStringResources.StationSelectNotAllowedRESDoesThis)
	End Function


	''' <summary>
	''' Likewise always refuses, ignoring externalReference.
	''' </summary>
	Function StationSelectBySplitExternalReference(externalReference As String) As BooleanResult Implements IStationSr.StationSelectBySplitExternalReference
		Return New BooleanResult(False, PlayoutStringResources.StationSelectBySplitExternalReferenceNotAllowedRESDoesThisText)
	End Function


	''' <summary>
	''' Needs both an open station database and a connected playout client. The checks run in that
	''' order, and the first one that fails decides the message. The information itself comes from
	''' the playout client, not from the database.
	''' </summary>
	Function StationGetSelectedInformation() As ObjectResult(Of StationInfo) Implements IStationSr.StationGetSelectedInformation
		Const DebugThisRoutine As DebugMode = DebugMode.Enabled
		___BRDebug.EnterMethod2(DebugThisRoutine)

		Try
			Dim ConnectionToUse As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			ConnectionToUse.UpdateMessageReceivedDate()

			With ConnectionToUse
				If (.MyriadDatabase Is Nothing) Then
					Return New ObjectResult(Of StationInfo)(Nothing, RESStringResources.NoOpenStationDatabaseText)
				End If

				If (.PlayoutRemoteManagerClient Is Nothing) Then
					Return New ObjectResult(Of StationInfo)(Nothing, PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
				End If

				With .PlayoutRemoteManagerClient
					If (Not .IsConnected) Then
						Return New ObjectResult(Of StationInfo)(Nothing, PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
					End If

					Return New ObjectResult(Of StationInfo)(.RemoteStationInformation)
				End With
			End With

		Catch e As Exception
			___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, e, True, False)
			Return New ObjectResult(Of StationInfo)(e)

		Finally
			___BRDebug.ExitMethod2(DebugThisRoutine)
		End Try
	End Function


	''' <summary>
	''' Unlike StationGetSelectedInformation, this has no database check. Only the playout client
	''' must exist and be connected, and the settings come from that client.
	''' </summary>
	Function StationGetSelectedSettings() As ObjectResult(Of StationSettings) Implements IStationSr.StationGetSelectedSettings
		Const DebugThisRoutine As DebugMode = DebugMode.Enabled
		___BRDebug.EnterMethod2(DebugThisRoutine)

		Try
			Dim ConnectionToUse As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			ConnectionToUse.UpdateMessageReceivedDate()

			If (ConnectionToUse.PlayoutRemoteManagerClient Is Nothing) Then
				Return New ObjectResult(Of StationSettings)(Nothing, PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
			End If

			With ConnectionToUse.PlayoutRemoteManagerClient
				If (Not .IsConnected) Then
					Return New ObjectResult(Of StationSettings)(Nothing, PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
				End If

				Return New ObjectResult(Of StationSettings)(.MyriadStationSettings)
			End With

		Catch e As Exception
			___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, e, True, False)
			Return New ObjectResult(Of StationSettings)(e)

		Finally
			___BRDebug.ExitMethod2(DebugThisRoutine)
		End Try
	End Function

#End Region

End Class
