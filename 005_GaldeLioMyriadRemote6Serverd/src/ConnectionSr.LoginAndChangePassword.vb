Imports System.Web.Http
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core
Imports System.Web.Http.Description
Imports GaldeLio.Directory6
Imports System.Web.Http.Filters
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports System.Net
Imports GaldeLio.MyriadPublicData.Core
Imports GaldeLio.MyriadRemote6.Serverd.Hubs
Imports GaldeLio.MyriadRemote6.Serverd.Reporting
Imports GaldeLio.MyriadRemote6.Serverd.Security

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

    ''' <summary>
    ''' Logs a remote user in and reports the outcome as a BooleanResult instead of throwing. It
    ''' rejects a blank name, returns early when the session is already known, and applies the
    ''' per-user-name and optional per-IP rate limiters. It then validates the credentials, queues
    ''' the user's connection and finishes through CompleteLoginInternal; adding the session is left
    ''' to the caller.
    ''' </summary>
    Private Async Function LoginInternalAsync(userName As String, password As String, userCode As String, isSoftwareAccount As Boolean, appType As ClientApplicationTypeEnum, sessionId As String) As Task(Of BooleanResult)

        'This no longer adds the session - that's done by the caller, because if we e.g. call by relogin/queueConnect then we actually don't have to login - just use existing Contact session info (GH95)

        'debug logging
        ___BRDebug.EnterMethod()
        ' Blank or whitespace-only names fail before any rate limiter is looked up or created, so
        ' they never count as attempts.
        If String.IsNullOrWhiteSpace(userName) Then
            ___BRDebug.ExitMethod("No username provided")
            Return New BooleanResult(False, My.Resources.PlayoutStringResources.NoUsernameWasProvidedErrorText)
        End If

        'new rate limiter code starts here
        Dim timer As Stopwatch = Stopwatch.StartNew
        Dim utcnow As Date = Date.UtcNow

        ' GH-1097: With a WebSocket, sometimes this is called twice. A websocket messes with the sessionid.
        ' If already logged in, then we can skip this loggin step.
        Try
            ' A session already registered for this id counts as logged in, so success is returned
            ' without validation or rate limiting. Either exception from the lookup is swallowed,
            ' and the login carries on as if no session existed.
            Dim loggedInSession = RemoteConnectionManager.GetFromSessionId(sessionId)
            If loggedInSession IsNot Nothing Then
                ___BRDebug.ExitMethod()
                Return New BooleanResult() With {.Result = True}
            End If
        Catch ex As System.Security.SecurityException
            ' If the cloud backup isn't enabled. There is no session.
        Catch ex As Exception
            ' Some other problem, most likely the cloud connect isn't logged in.
        End Try

        ' The endpoint feeds the IP rate limiter and is handed on to CompleteLoginInternal.
        Dim endpoint = GetRemoteEndpoint()

        Dim userNameRateLimiter As RateLimiter = Nothing
        ' A limiter exists for a user name only after a failed validation: the Catch below creates
        ' it and success removes it. A user with no recent failures skips this block.
        UserNameRateLimiters.TryGetValue(userName, userNameRateLimiter)

        Dim allTasks As New List(Of Task)
        If userNameRateLimiter IsNot Nothing Then
            ' A full queue refuses the attempt at once with a RateLimitException and writes the
            ' upper-cased user name to the shared log. Otherwise the limiter's wait task is
            ' collected so this attempt is spaced behind earlier ones.
            If userNameRateLimiter.IsQueueFull Then
                'no point waiting because the check is current here
                userNameRateLimiter.WaitAsync()
                RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Internal_Direct, "", String.Format(My.Resources.RemoteResources.LoginFailureTooManyRecentAttemptsByThisUserErrorText, userName.ToUpper))
                ___BRDebug.ExitMethod("Rejected, need userCode")
                Return New BooleanResult(False, New RateLimitException(My.Resources.PlayoutStringResources.TooManyLoginAttemptsWaitAShortWhileBeforeTryingAgainText))
            Else
                'we need to keep track of this attempt for aligning of future attempts (rate limiting)
                allTasks.Add(userNameRateLimiter.WaitAsync)
            End If
        End If


        'calculate port number from endpoint
        'we don't currently need port number for anything
        'e.g. for localhost RES on port 55012 connecting to Directory Studio, endpoint is [::1]:55012

        Dim ipAddress As String = Nothing

        Dim ipAddressRateLimiter As RateLimiter = Nothing
        ' The IP check runs only when the security setting enables it. If it is off, ipAddress
        ' stays Nothing, which also stops an IP limiter from being cleared or created later.
        If RemoteEditEngine.Current.RESSettings.Security.UseIpRateLimiter Then
            ipAddress = endpoint?.Address?.ToString
            ' Comparing with > "" treats Nothing and the empty string alike as no address.
            If ipAddress > "" Then
                IpAddressRateLimiters.TryGetValue(ipAddress, ipAddressRateLimiter)
            End If
            If ipAddressRateLimiter IsNot Nothing Then
                ' Same rule as for the user name: a full queue rejects now, otherwise the wait
                ' joins allTasks.
                If ipAddressRateLimiter.IsQueueFull Then
                    ipAddressRateLimiter.WaitAsync()
                    RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Internal_Direct, "", String.Format(My.Resources.RemoteResources.LoginFailureTooManyRecentAttemptsFromThisIpAddressErrorText, userName.ToUpper, ipAddress))
                    ___BRDebug.ExitMethod("Rejected, need userCode")
                    Return New BooleanResult(False, New RateLimitException(My.Resources.PlayoutStringResources.TooManyLoginAttemptsWaitAShortWhileBeforeTryingAgainText))
                Else
                    'we need to keep track of this attempt for aligning of future attempts (rate limiting)
                    allTasks.Add(ipAddressRateLimiter.WaitAsync)
                End If
            End If
        End If

        ' Both waits run together, so the delay is the longer of the two rather than their sum.
        ' Any exception from them is ignored and validation goes ahead.
        If allTasks.Any Then
            Try
                Await Task.WhenAll(allTasks)
            Catch
            End Try
        End If

        ' These properties go with the LoginFailed or RemoteUserLogin metrics event.
        ' UserCodeSupplied holds the Boolean in string form, e.g. "True".
        Dim MyProperty As New Dictionary(Of String, String)
        MyProperty.Item("appType") = appType.ToString
        MyProperty.Item("userName") = If(userName, "")
        MyProperty.Item("UserCodeSupplied") = Not String.IsNullOrWhiteSpace(userCode)

        Dim validator As New UserValidator
        Try
            ' Validation signals failure by throwing. The MFA flag comes from the directory
            ' settings.
            validator.ValidateWithConnectionType(userName, password, My.MyWpfExtension.Application.DirectoryDatabase.DirectorySettings.IsMFAEnabledRemoteAuth, userCode, isSoftwareAccount, SessionInformation.ConnectionTypeEnum.Remote, sessionId)

            'successfully validated user then clear security rate limit queues
            Dim dummy As RateLimiter = Nothing
            ' Success drops both limiters, so a user who failed a few times and then got in starts
            ' clean on the next failure.
            UserNameRateLimiters.TryRemove(userName, dummy)
            If ipAddress > "" Then
                IpAddressRateLimiters.TryRemove(ipAddress, dummy)
            End If

        Catch ex As Exception
            'unsuccessfully validated user - update security rate limit queues
            If userNameRateLimiter Is Nothing Then
                'queue doesn't yet exist for this userId
                userNameRateLimiter = New RateLimiter(MAX_CONCURRENT_REQUESTS, TimeSpan.FromSeconds(MAX_CONCURRENT_REQUESTS_TIMEUNIT_SECONDS))
                ' The first failure for a name creates its limiter with MAX_CONCURRENT_REQUESTS
                ' slots per MAX_CONCURRENT_REQUESTS_TIMEUNIT_SECONDS seconds. TryAdd keeps any
                ' entry another call added meanwhile, and later attempts find it at the top of
                ' this method.
                UserNameRateLimiters.TryAdd(userName, userNameRateLimiter)
            End If
            If RemoteEditEngine.Current.RESSettings.Security.UseIpRateLimiter AndAlso ipAddress > "" AndAlso ipAddressRateLimiter Is Nothing Then
                ipAddressRateLimiter = New RateLimiter(MAX_CONCURRENT_REQUESTS, TimeSpan.FromSeconds(MAX_CONCURRENT_REQUESTS_TIMEUNIT_SECONDS))
                IpAddressRateLimiters.TryAdd(ipAddress, ipAddressRateLimiter)
            End If
            ' A missing one-time code is returned without a metrics event or error report, so the
            ' client can ask for the code and retry. The limiters above are still created or kept,
            ' so that retry is rate limited like any other.
            If TypeOf ex Is Directory6.OTPCodeNeededException Then
                ___BRDebug.ExitMethod("Rejected, need userCode")
                Return New BooleanResult(False, ex)
            End If


            ' Security and other exceptions end the same way and differ only in the text of the
            ' debug report.
            If TypeOf ex Is System.Security.SecurityException Then
                MyProperty.Item("failReason") = If(ex.Message, "")
                _Metrics.TrackEvent("LoginFailed", MyProperty, Nothing)
                ___BRDebug.ReportError(Nothing, "validating the user (Security)", ex, True, False)
                ___BRDebug.ExitMethod("Failed")
                Return New BooleanResult(False, ex)
            Else
                MyProperty.Item("failReason") = If(ex.Message, "")
                _Metrics.TrackEvent("LoginFailed", MyProperty, Nothing)
                ___BRDebug.ReportError(Nothing, "validating the user", ex, True, False)
                ___BRDebug.ExitMethod("Failed")
                Return New BooleanResult(False, ex)
            End If

        End Try

        ' Reached only after validation succeeded, so validator.Contact is the validated contact,
        ' converted to a Myriad user.
        RemoteConnectionManager.QueueNewUserConnection(MyriadDatabaseCore6.GetAsMyriadUser(validator.Contact), sessionId, SessionInformation.ConnectionTypeEnum.Remote)

        Dim res = CompleteLoginInternal(userName, appType, sessionId, endpoint)
        ' A failure message from completing the login is passed back, and the queued connection
        ' stays. If res is Nothing the comparison is False and the method goes on to report
        ' success.
        If res?.FailOrExceptionMessage > "" Then
            ___BRDebug.ExitMethod(res.FailOrExceptionMessage)
            Return New BooleanResult(res)
        End If

        If res?.Result?.MyriadUser IsNot Nothing Then
            ' The authentication methods value is stored in its integer form.
            MyProperty.Item("AuthenticationSource") = CInt(res?.Result?.MyriadUser.AuthenticatedViaMethods)
        End If
        _Metrics.TrackEvent("RemoteUserLogin", MyProperty, Nothing)

        ___BRDebug.ExitMethod()
        Return New BooleanResult() With {.Result = True}

    End Function

    ''' <summary>
    ''' Changes the logged-in user's password after checking the old one against the stored hash.
    ''' Each refusal (no user, changing not allowed, Active Directory account, wrong old password)
    ''' returns a FailMessage rather than throwing. The Finally writes the exit trace on every path.
    ''' </summary>
    Public Async Function ChangePassword(oldPassword As String, newPassword As String) As Task(Of BooleanResult) Implements ICredentialsSr.ChangePassword
        ___BRDebug.EnterMethod()

        Dim connection As RemoteConnection = Nothing
        Dim currentConnection As RemoteConnection = Nothing
        Try
            ' The connection is looked up by this SignalR connection's id. If that yields Nothing,
            ' the next line throws and the outer Catch reports the couldn't-find-connection error.
            currentConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection = currentConnection

            ' Marks the connection active before any check runs.
            connection.UpdateMessageReceivedDate()

            If connection.MyriadUser Is Nothing Then
                ___BRDebug.Append("Not logged in")
                Return New BooleanResult() With {.FailMessage = My.Resources.RemoteResources.NoUserLoggedInText}
            End If

            If Not connection.MyriadUser.LoginCanChangePassword Then
                ___BRDebug.Append("User cannot change Password")
                Return New BooleanResult() With {.FailMessage = My.Resources.RemoteResources.YouCannotChangeYourPasswordText}
            End If
            If connection.MyriadUser.UseADAccountName Then
                ___BRDebug.Append("Cannot change AD Password")
                Return New BooleanResult() With {.FailMessage = My.Resources.RemoteResources.AccountIsLinkedToActiveDirectorySoCannotChangePasswordUsingMyriadText}
            End If

            'check old password is OK
            If Not String.Equals(ModGeneral.GetMD5CheckSum(oldPassword), connection.MyriadUser.PasswordMd5, StringComparison.InvariantCultureIgnoreCase) Then
                ' The old password is compared by hash, ignoring case so hex digits of either case
                ' match. A mismatch is also written to the connection's log with the login name.
                ___BRDebug.Append("wrong old password")
                currentConnection.AddToLog(String.Format(My.Resources.RemoteResources.UserFailedToChangePasswordOldPasswordNotCorrectErrorText, connection.MyriadUser.LoginName), AppLogItemStruct.SourceTypeEnum.Internal_Direct, RemoteLogging.LoggingLevelEnum.Normal)
                Return New BooleanResult() With {.FailMessage = My.Resources.RemoteResources.OldPasswordIsNotCorrectErrorText}
            End If

            'now try to change password
            Try
                ' The directory database makes the change. Only a True result updates the cached
                ' hash, so later checks in this session use the new password; False is returned
                ' without a log line.
                Dim res = Await connection.DirectoryDatabase.ChangeUserPasswordAsync(connection.MyriadUser.Reference, newPassword)
                If res Then
                    connection.MyriadUser.PasswordMd5 = ModGeneral.GetMD5CheckSum(newPassword)
                    currentConnection.AddToLog(My.Resources.RemoteResources.UserSuccessfullyChangedTheirPasswordText, AppLogItemStruct.SourceTypeEnum.Internal_Direct, RemoteLogging.LoggingLevelEnum.Normal)
                End If
                Return New BooleanResult(res)
            Catch ex As Exception
                ' Errors from the change itself return a failed result without a debug report,
                ' unlike errors in the lookup and checks, which the outer Catch reports.
                Return New BooleanResult(False, ex)
            End Try

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)
        Finally
            ___BRDebug.ExitMethod()
        End Try
    End Function

End Class
