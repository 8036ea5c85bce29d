Imports System.Collections.Generic
Imports System.Text.Encoding
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Interfaces
Imports GaldeLio.MyriadPlayoutCore6.VoiceTrackEngine
Imports GaldeLio.MyriadPlayoutCore6.VoiceTrackEngine.Interfaces
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadCore6.Models

Partial Public Class ConnectionSr
	Implements IVoiceTracksSr
#Region "AI Voice tracking"
	''' <summary>
	''' Returns the station's AI voice link templates wrapped in an ObjectResult; any exception is
	''' caught and returned inside an ObjectResult instead of being thrown to the caller.
	''' </summary>
	Public Async Function ReadAiVoiceTemplates(Optional stationId As Integer = -1) As Task(Of ObjectResult(Of List(Of MyriadDatabaseCore6.AiVoiceLinkTemplateInformation))) Implements IVoiceTracksSr.ReadAiVoiceTemplates
#If DEBUG Then
		BrDebug.EnterMethod("stationId" & stationId)
#End If

		Try
			' Finds the caller's connection by its session id; a failure here or in any later step
			' goes to the Catch.
			Dim SignalRConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			' Records that a message has just arrived on this connection.
			SignalRConnection.UpdateMessageReceivedDate()

			' Any negative stationId, including the default -1, means the caller's own station: -1
			' becomes SignalRConnection.StationId, while 0 is kept as is.
			If stationId < 0 Then stationId = SignalRConnection.StationId
			Dim tracks As List(Of AiVoiceLinkTemplateInformation) = Await GetPlayoutLog(stationId).GetAiVoiceLinkTemplatesAsync()
			Return New ObjectResult(Of List(Of AiVoiceLinkTemplateInformation))(tracks)
		Catch ex As Exception
			' Reports the exception with the connection error text before wrapping it in the
			' returned result.
			BrDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
			Return New ObjectResult(Of List(Of AiVoiceLinkTemplateInformation))(ex)
		Finally
#If DEBUG Then
			' Sits in Finally, so DEBUG builds log the method exit on both the success and the
			' error path.
			BrDebug.ExitMethod()
#End If
		End Try
	End Function

#End Region
End Class
