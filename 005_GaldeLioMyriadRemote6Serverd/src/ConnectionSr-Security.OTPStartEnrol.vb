' Starts one-time PIN enrolment for the user logged in on the calling connection. It requires a
' directory database and user permissions, rejects users with MFA disabled, and refuses if the
' directory already holds an OTP key for the user. Otherwise it generates a new key, keeps it on
' the connection as ProposedMFAKey and returns it. This method does not write the key to the
' directory.
#If Not HideAllCode Then

Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadRemote6
Imports System.Threading
Imports GaldeLio.Common6.WinForms
Imports GaldeLio.Directory6.DirectoryRoles

Partial Public Class ConnectionSr
    Implements ICredentialsSr

#Region "OTP"
    ''' <summary>
    ''' Returns the newly generated key, or a StringResult carrying a message or exception.
    ''' </summary>
    Public Async Function OTPStartEnrol() As Threading.Tasks.Task(Of StringResult) Implements ICredentialsSr.OTPStartEnrol

        Const DebugModeMethod As DebugMode = DebugMode.Minimal

        ___BRDebug.EnterMethod2(DebugModeMethod, "", "OTPStartEnrol", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Security.vb", 58)

        Try

            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)

            With connection

                .UpdateMessageReceivedDate()

                ' The ?. operator makes a missing MyriadUser fail this check too, so the code
                ' below can use MyriadUser without a null check.
                If .DirectoryDatabase Is Nothing OrElse .MyriadUser?.DirectoryPermissions Is Nothing Then

                    ___BRDebug.Append("Not logged in", DebugModeMethod, DebugIndent.Level0)

                    Return (New StringResult(Nothing, Localisation.My.Resources.GeneralResources.NotLoggedInText))

                End If ' If DirectoryDatabase Is Nothing OrElse MyriadUser Is Nothing OrElse MyriadUser.DirectoryPermissions Is Nothing Then

                ' A user with MFA disabled gets the permissions error text, and no key is
                ' generated for them.
                If .MyriadUser.LoginDisableMFA Then

                    ___BRDebug.Append("OTP Disabled for this user", DebugModeMethod, DebugIndent.Level0)

                    Return (New StringResult(Nothing, PlayoutStringResources.DontHaveCorrectPermissionsConfigureOTPInfoErrorText))

                End If

                .AddToLog(String.Format(PlayoutStringResources.StartingOneTimePINEnrollmentForValueText, connection.MyriadUser.LoginName), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)

                Try

                    ' This should be called by the user (I think from the user area) rather than by an administrator.
                    ' So don't check for administrator rights.

                    ' check that the user is not already enrolled for OTP
                    Dim OTPKey As String = Await .DirectoryDatabase.ReadUserOTPKeyAsync(.MyriadUser.Reference)

                    ' A key that is empty or only whitespace counts as not enrolled, so enrolment
                    ' goes ahead.
                    If Not String.IsNullOrWhiteSpace(OTPKey) Then

                        Return (New StringResult(Nothing, PlayoutStringResources.AlreadyEnrolledForOTPAuthErrorText))

                    End If ' If Not String.IsNullOrWhiteSpace(OTPKey) Then

                Catch ex As Exception

                    ' If reading the existing key fails, the method stops before generating a key,
                    ' and ProposedMFAKey keeps its earlier value.
                    Return New StringResult(Nothing, ex)

                End Try ' Try

                ' Generate a new OTP key.

                .ProposedMFAKey = MFAHandler.GenerateOTPKey()

                ' Each successful call replaces any key proposed earlier on this connection.
                Return (New StringResult(.ProposedMFAKey))

            End With ' With connection

        Catch ex As Exception

            ' Catches failures outside the key read, including a connection that could not be
            ' found.
            ___BRDebug.ReportError(Nothing, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)

            Return (New StringResult(Nothing, ex))

        Finally

            ___BRDebug.ExitMethod2(DebugModeMethod, "", "OTPStartEnrol", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Security.vb", 107)

        End Try

    End Function
#End Region ' ' OTP

End Class

#End If ' If Not HideAllCode Then
