' SignalR hub methods on the caller's connection that write a database credential and log users
' in. WriteCredential finds the caller's RemoteConnection by SignalR connection id, checks remote
' administration, login state and permission, then hands the credential to the connection's
' database credential storage. Each login entry point passes the caller's connection id to
' LoginInternalAsync, varying the OTP code, software-account flag and application type.
' LoginWithOTPCode copies that result and, on success, adds a reconnect key.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCore6.Connections.RES
Imports GaldeLio.MyriadDatabaseCore6.Credentials
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Serverd.RemoteEditEngine
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
	Inherits Hub(Of ICallbackSr)
	Implements ICredentialsSr, IConnectionSr

#Region "ICredentialsSr"
	Public Async Function WriteCredential(credential As Credential) As Task(Of IntegerResult) _
			Implements ICredentialsSr.WriteCredential
		Try
			BRDebug.EnterMethod()

			' If no connection matches this id, the first member access below throws and the catch
			' returns the exception as a failed result.
			Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

			With remoteConnection
				.UpdateMessageReceivedDate()

				' Checks run in order: remote administration, then login, then permission. Each
				' failure returns a message rather than throwing.
				If Not .CanRemoteAdminister Then
					remoteConnection.AddToLog(My.Resources.RESStringResources.RejectedWritingCredentialRemoteAdministrationNotEnabledText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)

					Return New IntegerResult With {
						.FailMessage = My.Resources.RemoteResources.RemoteAdminFeaturesNotEnabledErrorText
					}
				End If

				' A missing user, permission set or general permissions all count as not logged
				' in, which guards the dereference on the next check.
				If .MyriadUser?.MyriadPermissions?.General Is Nothing Then
					Return New IntegerResult With {
						.FailMessage = My.Resources.GeneralResources.NotLoggedInText
					}
				End If

				If Not .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
					BRDebug.Append("Doesn't have CanEditDatabaseSettings permissions")

					Return New IntegerResult With {
						.FailMessage = My.Resources.DatabaseResources.UserNotAuthorisedToWriteCredentialsErrorText
					}
				End If

				' The storage result is returned as is, so its success or failure reaches the
				' client unchanged.
				Dim result = Await .MyriadDatabase.CredentialsStorage.WriteCredentialAsync(credential)
				BRDebug.Append($"Result {result}")
				Return result
			End With

		Catch ex As Exception
			BRDebug.ReportError(Nothing, "couldn't find connection", ex)
			Return New IntegerResult(ex)
		Finally
			BRDebug.ExitMethod()
		End Try
	End Function

#Region "ILoginSr"
	Public Async Function Login(userName As String, password As String) As Task(Of BooleanResult) _
			Implements IConnectionSr.Login
		' Same as LoginWithApplicationType with the application type left as Unknown.
		Return Await LoginWithApplicationType(userName, password, ClientApplicationTypeEnum.Unknown)
	End Function

	Public Async Function LoginWithApplicationType(userName As String, password As String, appType As ClientApplicationTypeEnum) As Task(Of BooleanResult) _
			Implements IConnectionSr.LoginWithApplicationType
		Return Await LoginInternalAsync(userName, password, Nothing, False, appType, Context.ConnectionId)
	End Function

	Public Async Function LoginSoftwareAccount(userName As String, password As String, appType As ClientApplicationTypeEnum) As Task(Of BooleanResult) _
			Implements IConnectionSr.LoginSoftwareAccount
		Return Await LoginInternalAsync(userName, password, Nothing, True, appType, Context.ConnectionId)
	End Function

#Region "Login with OTP"
	Async Function LoginWithOTPCode(userName As String, password As String, userCode As String, appType As ClientApplicationTypeEnum) As Task(Of IConnectionBase.LoginWithOTPCodeResult) _
			Implements IConnectionSr.LoginWithOTPCode

		Dim ret = Await LoginInternalAsync(userName, password, userCode, False, appType, Context.ConnectionId)

		' A Nothing login result is passed through without building an OTP result.
		If ret Is Nothing Then
			Return Nothing
		End If

		Dim loginWithOtp As New IConnectionBase.LoginWithOTPCodeResult With {
			.Result = ret.Result,
			.ExceptionTypeName = ret.ExceptionTypeName,
			.ExceptionMessage = ret.ExceptionMessage,
			.FailMessage = ret.FailMessage
		}

		If loginWithOtp.Result Then
			' A null code counts as length 0. A 6-character code such as 123456 gets a fresh key,
			' while a code longer than 10 characters is returned unchanged as the reconnect key.
			If If(userCode, "").Length <= 10 Then
				loginWithOtp.ReconnectKey = RemoteEditEngine.Current.GenerateNewUserReconnectKey(userName)

				' Any failure while storing the key on the connection is ignored, so the client
				' still receives the key.
				Try
					Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

					If Not remoteConnection Is Nothing Then
						remoteConnection.UserReconnectKey = loginWithOtp.ReconnectKey
					End If

				Catch ex As Exception

				End Try
			Else
				loginWithOtp.ReconnectKey = userCode
			End If
		End If

		Return loginWithOtp

	End Function
#End Region

#End Region

#End Region

End Class
