' Hub methods on the SignalR connection class complete and remove one-time-password (OTP) sign-in
' for the calling user, and return the news story categories. Each method finds the caller's
' RemoteConnection from the SignalR connection id, refreshes its last-message time, and checks the
' session state before using the directory or news database. Completing enrolment needs a
' ProposedMFAKey already held on the connection; the code is checked against that key before the
' key is saved. Failures go back to the client inside result objects instead of being thrown, and
' debug enter/exit tracing wraps each call.
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR
Imports VerifyUserOTPCodeResult = GaldeLio.Directory6.DirectoryDatabase.VerifyUserOTPCodeResult

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

#Region "Security functions"

    ''' <summary>
    ''' Finishes a pending OTP enrolment. The code must verify against the connection's proposed
    ''' key, which is then saved as the user's OTP key. On success the proposed key is cleared, so
    ''' the same enrolment cannot be completed twice, and the connection's authentication method
    ''' becomes OTP.
    ''' </summary>
    Public Async Function OTPCompleteEnrol(userCode As String) As Task(Of BooleanResult) Implements ISecuritySr.OTPCompleteEnrol
        ___BRDebug.EnterMethod2(DebugMode.SignalR, "", "OTPCompleteEnrol", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Security.vb", 115)

        ' A blank or whitespace code is rejected before the connection lookup and before the Try,
        ' so the Finally does not run here and the trace exit has to be written explicitly.
        If String.IsNullOrWhiteSpace(userCode) Then
            ___BRDebug.ExitMethod2(DebugMode.SignalR, "No code provided", "OTPCompleteEnrol", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Security.vb", 119)
            Return New BooleanResult(False, My.Resources.PlayoutStringResources.NoCodeProvidedErrorText)
        End If

        Try
            ' If the lookup throws, or returns Nothing so that the next line throws, the outer
            ' Catch reports it with the could-not-find-connection text.
            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()

            ' The null-conditional operator means a missing MyriadUser also counts as not logged
            ' in, as does a user without directory permissions.
            If remoteConnection.DirectoryDatabase Is Nothing OrElse remoteConnection.MyriadUser?.DirectoryPermissions Is Nothing Then
                ___BRDebug.Append("Not logged in", DebugMode.SignalR, DebugIndent.None)
                Return New BooleanResult(False, My.Resources.GeneralResources.NotLoggedInText)
            End If

            ' An empty proposed key means no enrolment is in progress on this connection, so there
            ' is nothing to confirm.
            If String.IsNullOrWhiteSpace(remoteConnection.ProposedMFAKey) Then
                ___BRDebug.Append("Enrollment has not started", DebugMode.SignalR, DebugIndent.None)
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.EnrollmentHasNotStartedErrorText)
            End If

            ' The code is checked against the proposed key held in memory, because that key is not
            ' saved for the user until the write below.
            If Not MFAHandler.VerifyOTPCode(remoteConnection.ProposedMFAKey, userCode) Then
                ___BRDebug.Append("Code does not verify", DebugMode.SignalR, DebugIndent.None)
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.CodeCannotBeVerifiedToCompleteEnrollmentForOTPAuthErrorText)
            End If

            ' The security log entry is written before the database write, so the attempt is
            ' recorded even if the write then fails.
            remoteConnection.AddToLog(String.Format(My.Resources.PlayoutStringResources.EnablingOTPForValueText, remoteConnection.MyriadUser.LoginName), AppLogItemStruct.SourceTypeEnum.Security, RemoteLogging.LoggingLevelEnum.Normal)

            ' Database failures are returned as a false result carrying the exception. They skip
            ' ReportError and are not reported as connection-lookup errors.
            Try
                Dim success As Boolean = Await remoteConnection.DirectoryDatabase.ChangeUserOTPKeyAsync(remoteConnection.MyriadUser.Reference, remoteConnection.ProposedMFAKey)
                ' If the write returns false, the proposed key is kept, so the user can try again
                ' with a new code.
                If success Then
                    remoteConnection.ProposedMFAKey = Nothing
                    remoteConnection.AuthenticationMethod = RemoteConnection.AuthenticationMethodEnum.OTP
                End If
                Return New BooleanResult(success)
            Catch ex As Exception
                Return New BooleanResult(False, ex)
            End Try
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.SignalR, "", "OTPCompleteEnrol", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Security.vb", 172)
        End Try
    End Function

    ''' <summary>
    ''' Removes OTP for the logged-in user after checking the code against the user's stored key
    ''' through the directory database. Unlike enrolment, it leaves the connection's
    ''' AuthenticationMethod unchanged.
    ''' </summary>
    Public Async Function OTPDisable(userCode As String) As Task(Of BooleanResult) Implements ISecuritySr.OTPDisable
        ___BRDebug.EnterMethod2(DebugMode.SignalR, "", "OTPDisable", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Security.vb", 180)

        If String.IsNullOrWhiteSpace(userCode) Then
            ___BRDebug.ExitMethod2(DebugMode.SignalR, "No code provided", "OTPDisable", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Security.vb", 184)
            Return New BooleanResult(False, My.Resources.PlayoutStringResources.NoCodeProvidedErrorText)
        End If

        Try
            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()

            If remoteConnection.DirectoryDatabase Is Nothing OrElse remoteConnection.MyriadUser?.DirectoryPermissions Is Nothing Then
                ___BRDebug.Append("Not logged in", DebugMode.SignalR, DebugIndent.None)
                Return New BooleanResult(False, My.Resources.GeneralResources.NotLoggedInText)
            End If

            Dim verifyResult As VerifyUserOTPCodeResult = Await remoteConnection.DirectoryDatabase.VerifyUserOTPCodeAsync(remoteConnection.MyriadUser.Reference, userCode)
            ' Only InvalidCode and NotEnabled reject the request, and each rejection is written to
            ' the security log. Case Else covers every other result, including a valid code.
            Select Case verifyResult
                Case VerifyUserOTPCodeResult.InvalidCode
                    remoteConnection.AddToLog(String.Format(My.Resources.PlayoutStringResources.RequestToDisableOTPForValueRejectedCodeInvalidErrorText, remoteConnection.MyriadUser.LoginName), AppLogItemStruct.SourceTypeEnum.Security, RemoteLogging.LoggingLevelEnum.Normal)
                    ___BRDebug.Append("Code does not verify", DebugMode.SignalR, DebugIndent.None)
                    Return New BooleanResult(False, My.Resources.PlayoutStringResources.ProvidedCodeCannotBeVerifiedErrorText)

                Case VerifyUserOTPCodeResult.NotEnabled
                    remoteConnection.AddToLog(String.Format(My.Resources.PlayoutStringResources.RequestToDisableOTPForValueRejectedUserNotEnabledForOTPErrorText, remoteConnection.MyriadUser.LoginName), AppLogItemStruct.SourceTypeEnum.Security, RemoteLogging.LoggingLevelEnum.Normal)
                    ___BRDebug.Append("User is not enabled for OTP", DebugMode.SignalR, DebugIndent.None)
                    Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotEnabledForOTPAuthErrorText)

                Case Else
                    remoteConnection.AddToLog(String.Format(My.Resources.PlayoutStringResources.RemovingOTPForValueText, remoteConnection.MyriadUser.LoginName), AppLogItemStruct.SourceTypeEnum.Security, RemoteLogging.LoggingLevelEnum.Normal)
            End Select

            Try
                ' Writing Nothing as the key removes the user's OTP key. A false result from the
                ' database is passed straight back to the client.
                Dim success As Boolean = Await remoteConnection.DirectoryDatabase.ChangeUserOTPKeyAsync(remoteConnection.MyriadUser.Reference, Nothing)
                Return New BooleanResult(success)
            Catch ex As Exception
                Return New BooleanResult(False, ex)
            End Try
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.SignalR, "", "OTPDisable", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Security.vb", 239)
        End Try
    End Function

#End Region

#Region "Database functions"

    ''' <summary>
    ''' Returns the story categories from the connection's news database, or a result with a message
    ''' when news access is switched off server-wide or no news database is open.
    ''' </summary>
    Public Async Function GetNewsStoryCategories() As Task(Of ObjectResult(Of List(Of Category))) Implements IDatabaseSr.GetNewsStoryCategories
        ' The body has no other Await, so awaiting an already completed task keeps the method
        ' Async for the interface while the rest of it runs synchronously.
        Await Task.CompletedTask

        ___BRDebug.EnterMethod2(DebugMode.SignalR, "", "GetNewsStoryCategories", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-News.vb", 889)

        ' The server-wide setting is checked before the connection lookup. When it is off, the
        ' message is returned without refreshing the connection's message date.
        If Not My.Application.RemoteEditServerSettings.UseNewsDatabase Then
            ___BRDebug.ExitMethod2(DebugMode.SignalR, "News database access disabled", "GetNewsStoryCategories", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-News.vb", 892)
            Return New ObjectResult(Of List(Of Category))(Nothing, My.Resources.PlayoutStringResources.RESNotConfiguredToUseMyriadNewsDatabaseText)
        End If

        Try
            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()
            ' A connection with no news database open gets an explanatory message instead of a
            ' null-reference failure.
            If remoteConnection.MyriadNewsDatabase Is Nothing Then Return New ObjectResult(Of List(Of Category))(Nothing, My.Resources.PlayoutStringResources.NoNewsDatabaseOpenText)
            ' The database's own result object is returned unchanged, together with any error it
            ' carries.
            Return remoteConnection.MyriadNewsDatabase.GetStoryCategories
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of List(Of Category))(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.SignalR, "", "GetNewsStoryCategories", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-News.vb", 910)
        End Try
    End Function

#End Region

End Class
