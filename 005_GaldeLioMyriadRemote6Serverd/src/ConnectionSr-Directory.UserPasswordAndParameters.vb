Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.Licensing6
Imports GaldeLio.Localisation
Imports Newtonsoft.Json

Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)

#Region "Directory Management Methods"

    ''' <summary>
    ''' Changes a contact's password after four gate checks, then writes a line to the connection's
    ''' log. The checks run in a fixed order: station selected, directory feature enabled, logged in
    ''' with directory permissions, and CanEditUsersAnywhere. The first one that fails decides the
    ''' localised message returned. ReadUserParameters and WriteUserParameters repeat the same
    ''' chain, so a change to one should be made to all three.
    ''' </summary>
    Public Async Function SetUserPassword(ByVal contactReference As Integer, ByVal newPassword As String) As Task(Of BooleanResult) Implements ICredentialsSr.SetUserPassword
        Const DEBUG_NAME As String = "SetUserPassword"
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", DEBUG_NAME, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Directory.vb", 1688)
        Try
            ' The hub's Context.ConnectionId is used as the session id. If no connection is found,
            ' con is Nothing and the next line throws a NullReferenceException. The outer Catch
            ' then reports it with the could-not-find-connection text.
            Dim con As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            ' The received date is updated before any check, so calls that are rejected still
            ' count as activity on the connection.
            con.UpdateMessageReceivedDate()
            Dim reason As String
            ' Only negative ids count as "no station", so a StationId of 0 passes this check.
            If (con.StationId < 0) Then
                reason = MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText
                ' The reason strings are only written to the debug trace. The caller gets the
                ' localised resource text instead.
                ___BRDebug.Append(reason, DebugMode.Normal, DebugIndent.None)
                Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText)
            Else
                If Not con.CanRemoteManageDirectory Then
                    reason = "Does not have Manage Directory feature"
                    ___BRDebug.Append(reason, DebugMode.Normal, DebugIndent.None)
                    Return New BooleanResult(False, MyriadRemote6.Core.My.Resources.RESStringResources.StationNotEnabledForRemoteDirectoryManagementText)
                Else
                    ' The ?. means a Nothing MyriadUser is treated as not logged in rather than
                    ' throwing. If MyriadUser holds a non-Contact value, CType throws and the
                    ' outer Catch handles it.
                    If (con.DirectoryDatabase Is Nothing) OrElse (CType(con.MyriadUser, Directory6.Contact)?.DirectoryPermissions Is Nothing) Then
                        reason = "Not logged in"
                        ___BRDebug.Append(reason, DebugMode.Normal, DebugIndent.None)
                        Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotLoggedInText)
                    Else
                        ' Past the previous check, both the Contact and its DirectoryPermissions
                        ' are known to be non-Nothing, so this second cast cannot hit a null.
                        If Not CType(con.MyriadUser, Directory6.Contact).DirectoryPermissions.CanEditUsersAnywhere Then
                            reason = "Doesn't have CanEditUsersAnywhere permissions"
                            ___BRDebug.Append(reason, DebugMode.Normal, DebugIndent.None)
                            Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DontHaveCorrectPermissionsToEditUsersRemotelyText)
                        End If
                    End If
                End If
            End If

            ' This inner Try turns database failures into a failed result carrying the exception.
            ' The outer Catch, which reports a missing connection, is kept for connection
            ' problems.
            Try
                Dim success As Boolean = Await con.DirectoryDatabase.ChangeUserPasswordAsync(contactReference, newPassword)
                ' The login name is read whether or not the change succeeded. It is only used to
                ' name the contact in the log line.
                Dim loginName As StringResult = Await con.DirectoryDatabase.ReadContactLoginNameAsync(contactReference)
                ' A missing or blank login name falls back to the reference number. For example, a
                ' Nothing result for contact 42 logs the name "42".
                Dim userName As String = If(Not String.IsNullOrWhiteSpace(loginName?.Result), loginName.Result, contactReference.ToString())
                If success Then
                    con.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ChangingPasswordForContactValueText, userName), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
                Else
                    con.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.FailedChangingPasswordForContactValueText, userName), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
                End If

                ' The result carries only the success flag. The outcome detail goes to the
                ' connection log, not to the caller.
                Return New BooleanResult(success)
            Catch ex As Exception
                Return New BooleanResult(False, ex)
            End Try
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, "", DEBUG_NAME, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Directory.vb", 1741)
        End Try
    End Function

    ''' <summary>
    ''' Returns a contact's reference and stored password fields as JSON encrypted with Simple3Des.
    ''' The checks match those in SetUserPassword. The key is the connection's SessionId, which is
    ''' the same key WriteUserParameters uses to decrypt. So the blob round-trips only through a
    ''' connection with the same SessionId.
    ''' </summary>
    Public Async Function ReadUserParameters(ByVal contactReference As Integer) As Task(Of StringResult) Implements ICredentialsSr.ReadUserParameters
        Const DEBUG_NAME As String = "ReadUserParameters"
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", DEBUG_NAME, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Directory.vb", 1747)
        Try
            Dim con As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            con.UpdateMessageReceivedDate()
            Dim reason As String
            If (con.StationId < 0) Then
                reason = MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText
                ___BRDebug.Append(reason, DebugMode.Normal, DebugIndent.None)
                Return New StringResult With {.FailMessage = MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText}
            Else
                If Not con.CanRemoteManageDirectory Then
                    reason = "Does not have Manage Directory feature"
                    ___BRDebug.Append(reason, DebugMode.Normal, DebugIndent.None)
                    Return New StringResult With {.FailMessage = MyriadRemote6.Core.My.Resources.RESStringResources.StationNotEnabledForRemoteDirectoryManagementText}
                Else
                    If (con.DirectoryDatabase Is Nothing) OrElse (CType(con.MyriadUser, Directory6.Contact)?.DirectoryPermissions Is Nothing) Then
                        reason = "Not logged in"
                        ___BRDebug.Append(reason, DebugMode.Normal, DebugIndent.None)
                        Return New StringResult With {.FailMessage = Localisation.My.Resources.GeneralResources.NotLoggedInText}
                    Else
                        If Not CType(con.MyriadUser, Directory6.Contact).DirectoryPermissions.CanEditUsersAnywhere Then
                            reason = "Doesn't have CanEditUsersAnywhere permissions"
                            ___BRDebug.Append(reason, DebugMode.Normal, DebugIndent.None)
                            Return New StringResult With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DontHaveCorrectPermissionsToEditUsersRemotelyText}
                        End If
                    End If
                End If
            End If

            Try
                ' If the read returns Nothing, the next line throws on user.Reference. The Catch
                ' further down returns an empty message with that exception.
                Dim user As Directory6.Contact = Await con.DirectoryDatabase.ReadContactAsync(contactReference, True)
                ' PasswordMd5 and BrPassword are carried in the MetaChecksum1 and MetaChecksum2
                ' fields. WriteUserParameters receives them back in the same fields.
                Dim userParams As New Directory6.DirectoryDatabase.UserParameters With {.Reference = user.Reference, .MetaChecksum1 = user.PasswordMd5, .MetaChecksum2 = user.BrPassword}
                Dim crypt As New Simple3Des(con.SessionId)
                ' Serialisation and encryption failures get their own Catch. The text returned by
                ' ReportError becomes the fail message, so the caller sees the reported reason
                ' rather than an empty string.
                Try
                    Dim encryptedParams As String = crypt.EncryptData(JsonConvert.SerializeObject(userParams))
                    Return New StringResult(encryptedParams)
                Catch ex As Exception
                    Dim reasopn As String = ___BRDebug.ReportError("preparing the User Parameters", ex, True, True)
                    Return New StringResult(reasopn, ex)
                End Try

            Catch ex As Exception
                ' Failures in reading the contact return an empty message with the exception
                ' attached.
                Return New StringResult("", ex)
            End Try
        Catch ex As Exception
            ' This Catch handles anything thrown before the inner Try, such as a missing
            ' connection or a failed cast of MyriadUser.
            ___BRDebug.ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New StringResult("", ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, "", DEBUG_NAME, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Directory.vb", 1807)
        End Try
    End Function

    ''' <summary>
    ''' Accepts a blob produced by ReadUserParameters, decrypts it with the session key, and hands
    ''' the parameters to the directory database. Permission checks are the same as in
    ''' SetUserPassword.
    ''' </summary>
    Public Async Function WriteUserParameters(ByVal params As String) As Task(Of BooleanResult) Implements ICredentialsSr.WriteUserParameters
        Const DEBUG_NAME As String = "WriteUserParameters"
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", DEBUG_NAME, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Directory.vb", 1814)
        ' A Nothing argument returns before the Try, so the Finally never runs. ExitMethod2 is
        ' called here instead, to close the trace opened above. Its returned string becomes the
        ' fail message. An empty string is not caught here and fails later at decryption.
        If params Is Nothing Then
            Return New BooleanResult With {.FailMessage = ___BRDebug.ExitMethod2(DebugMode.Normal, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoParametersSuppliedText, DEBUG_NAME, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Directory.vb", 1817)}
        End If
        Try
            Dim con As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            con.UpdateMessageReceivedDate()
            Dim reason As String
            If (con.StationId < 0) Then
                reason = MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText
                ___BRDebug.Append(reason, DebugMode.Normal, DebugIndent.None)
                Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText)
            Else
                If Not con.CanRemoteManageDirectory Then
                    reason = "Does not have Manage Directory feature"
                    ___BRDebug.Append(reason, DebugMode.Normal, DebugIndent.None)
                    Return New BooleanResult(False, MyriadRemote6.Core.My.Resources.RESStringResources.StationNotEnabledForRemoteDirectoryManagementText)
                Else
                    If (con.DirectoryDatabase Is Nothing) OrElse (CType(con.MyriadUser, Directory6.Contact)?.DirectoryPermissions Is Nothing) Then
                        reason = "Not logged in"
                        ___BRDebug.Append(reason, DebugMode.Normal, DebugIndent.None)
                        Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotLoggedInText)
                    Else
                        If Not CType(con.MyriadUser, Directory6.Contact).DirectoryPermissions.CanEditUsersAnywhere Then
                            reason = "Doesn't have CanEditUsersAnywhere permissions"
                            ___BRDebug.Append(reason, DebugMode.Normal, DebugIndent.None)
                            Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DontHaveCorrectPermissionsToEditUsersRemotelyText)
                        End If
                    End If
                End If
            End If

            Try
                ' This key must match the one used in ReadUserParameters. A blob from a connection
                ' with a different SessionId will not decrypt correctly.
                Dim crypt As New Simple3Des(con.SessionId)
                Dim decypheredParams As Directory6.DirectoryDatabase.UserParameters
                Try
                    ' Decryption and JSON parsing share one Catch. A tampered, truncated or
                    ' wrong-key blob therefore produces the same "decrypting" failure, with the
                    ' reason returned by ReportError.
                    decypheredParams = JsonConvert.DeserializeObject(Of Directory6.DirectoryDatabase.UserParameters)(crypt.DecryptData(params))
                Catch ex As Exception
                    Dim failReason As String = ___BRDebug.ReportError("decrypting the User Parameters", ex, True, True)
                    Return New BooleanResult(False, failReason, ex)
                End Try
                ' The database result is returned unchanged. Unlike SetUserPassword, nothing is
                ' added to the connection log here.
                Return Await con.DirectoryDatabase.WriteUserParameters(decypheredParams, False)
            Catch ex As Exception
                ' Exceptions from the database write are returned with the exception attached but
                ' without a debug report.
                Return New BooleanResult(False, ex)
            End Try
        Catch ex As Exception
            ' Reached only for failures before the inner Try, such as a missing connection. It
            ' reports with the could-not-find-connection text.
            ___BRDebug.ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)
        Finally
            ' The Finally closes the trace opened by EnterMethod2 on every path that enters the
            ' Try, including the early returns from the permission checks.
            ___BRDebug.ExitMethod2(DebugMode.Normal, "", DEBUG_NAME, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Directory.vb", 1868)
        End Try
    End Function

#End Region

End Class
