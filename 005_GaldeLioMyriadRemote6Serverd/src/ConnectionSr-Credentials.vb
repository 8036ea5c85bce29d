' Serves a remote request to read one stored credential's info by reference. The caller's
' connection is found from the hub connection id and its last-message time is updated. Remote
' administration, a logged-in user and the CanEditDatabaseSettings permission are then checked in
' turn before credentials storage is read. Rejections and exceptions come back as results carrying
' a fail message or the exception.
Imports GaldeLio.Common6

Imports GaldeLio.MyriadDatabaseCore6.Credentials
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6

Partial Public Class ConnectionSr
	Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)

	Public Async Function ReadCredentialInfo(reference As Integer) As Task(Of ObjectResult(Of CredentialInfo)) Implements ICredentialsSr.ReadCredentialInfo
		Dim fName As String = GetCurrentMethod()

		Try
			Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			Dim connection = remoteConnection
			connection.UpdateMessageReceivedDate()

			If connection.CanRemoteAdminister = False Then
				remoteConnection.AddToLog(My.Resources.RESStringResources.RejectedReadingCredentialsRemoteAdministrationNotEnabledText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
				Return New ObjectResult(Of CredentialInfo)() With {.FailMessage = My.Resources.RemoteResources.RemoteAdminFeaturesNotEnabledErrorText}
			End If

			' A missing user, permissions set or general permissions all return "not logged in",
			' so the next check can use them directly.
			If connection.MyriadUser?.MyriadPermissions?.General Is Nothing Then
				Return New ObjectResult(Of CredentialInfo)() With {.FailMessage = My.Resources.GeneralResources.NotLoggedInText}
			End If
			If connection.MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings = False Then
				DebugAppend("Doesn't have CanEditDatabaseSettings permissions")
				Return New ObjectResult(Of CredentialInfo)() With {.FailMessage = My.Resources.DatabaseResources.UserNotAuthorisedToReadCredentialsErrorText}
			Else
				Dim credentialInfo = Await connection.MyriadDatabase.CredentialsStorage.ReadCredentialInfoAsync(reference)
				DebugAppend(DebugMode, $"Result {credentialInfo?.ToString}")
				' The storage result is passed back as it is, with its own success or failure.
				Return credentialInfo
			End If

		Catch ex As Exception
			ReportError(Nothing, "couldn't find connection", ex, True, False)
			Return New ObjectResult(Of CredentialInfo)(ex)
		Finally
			' Runs on every return path, including early rejections and caught exceptions.
			ExitMethod(fName)
		End Try
	End Function
End Class
