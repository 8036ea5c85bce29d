' Returns the bytes of an image attached to a news story for the remote session behind the current
' connection. If the station lacks remote news access or has no news database open, it returns an
' empty byte array with a fail message. Any exception is logged and returned inside a result
' holding an empty array.
Imports System.Drawing
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks.TaskJobBase
Imports Localisation = GaldeLio.Localisation


Partial Public Class ConnectionSr


#Region "News"

#Region "News Stories"

	Public Async Function ReadNewsStoryImageAttachment(storyReference As Integer, filename As String) As Task(Of ObjectResult(Of Byte())) Implements INewsSr6.ReadNewsStoryImageAttachmentSr
		Dim result As ObjectResult(Of Byte()) = Nothing

		Try
			Dim remote = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			remote.UpdateMessageReceivedDate()

			If (remote.CanRemoteAccessMyriadNews = False) Then
				_logger.Append("Does not have Myriad News feature")
				result = New ObjectResult(Of Byte())(Array.Empty(Of Byte)(), RESStringResources.StationNotEnabledForRemoteMyriadNewsAccessText)
				Return result
			End If

			If (Nothing Is remote.MyriadNewsDatabase) Then
				result = New ObjectResult(Of Byte())(Array.Empty(Of Byte)(), PlayoutStringResources.NoNewsDatabaseOpenText)
				Return result
			End If

			' The database call builds the whole result, so its success or failure reaches the
			' caller unchanged.
			result = Await remote.MyriadNewsDatabase.ReadStoryImageAttachmentAsync(storyReference, filename)

		Catch ex As Exception
			_logger.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
			Return New ObjectResult(Of Byte())(Array.Empty(Of Byte)(), ex)

		Finally
			' This also runs after each early return, so the exit is logged on every path.
			_logger.ExitMethod()

		End Try

		Return result

	End Function

#End Region 'News Stories

#End Region

End Class
