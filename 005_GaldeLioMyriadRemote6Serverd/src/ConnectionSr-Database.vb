' Opens a database for the calling SignalR client and reports the outcome as a BooleanResult. A
' blank name falls back to the edit engine's own database. The client is looked up by connection
' id and refused when remote sign-in must use a one-time PIN but did not. Otherwise the open is
' handed to the client's service instance, and replication clients get their connect time stamped
' on success. Exceptions come back as a failed result carrying the exception.
Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core

Partial Public Class ConnectionSr

  Public Async Function OpenDatabase(ByVal dbName As String) As Task(Of BooleanResult) Implements IConnectionSr.OpenDatabase

    Using _BRDing As New DebugMethod(___BRDebug.DebugMode, "dbName:" & dbName): End Using

    ' A null or whitespace name is replaced by the engine's internal database name. The
    ' null-conditional chain yields Nothing when there is no engine or database, and the next
    ' check catches that.
    If String.IsNullOrWhiteSpace(dbName) Then
      dbName = RemoteEditEngine.Current?.InternalMyriadDatabase?.DatabaseName
    End If

    If String.IsNullOrWhiteSpace(dbName) Then
      ' - - No Database name to open
      Using _BRDedm As New DebugExitMethod(___BRDebug.DebugMode, "No dbName"): End Using
      Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoDatabaseNameSpecifiedFailureText)
    End If

    Try
      ' If the lookup throws, or a Nothing client is dereferenced, the Catch turns it into a
      ' failed result.
      Dim Client = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

      Client.UpdateMessageReceivedDate()

      ' Refusal needs all four conditions: client version at least 6.1.23111, not signed in by
      ' OTP, MFA not disabled for the user, and MFA required by the directory. Older clients skip
      ' the check entirely.
      If _
        (Client.ClientSoftwareVersion >= New Version(6, 1, 23111)) _
        AndAlso (Client.AuthenticationMethod <> RemoteConnection.AuthenticationMethodEnum.OTP) _
        AndAlso (DirectCast(Client.MyriadUser, Directory6.Contact).LoginDisableMFA = False _
                 AndAlso (Client.DirectoryDatabase.DirectorySettings.IsMFARequiredRemoteAuth)) Then

        Client.AddToLog(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RemoteUserDidNotSignInWithOTPSoRefusedOpenDatabaseText)
        Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.YouMustSignInWithYourOneTimePinText)
      End If

      Dim R = Await Client.ServiceInstance.OpenDatabase(dbName)

      ' The replication connect date is written in UTC and only after a successful open.
      If R AndAlso Client.IsReplicationClient Then
        Client.MyriadDatabase?.DatabaseSettings?.SetLastReplicationConnectDate(DateTime.UtcNow)
      End If

      Using _BRDfd As New DebugFlowDescription(___BRDebug.DebugMode, "Result: {0}", R.ToString()): End Using

      Return New BooleanResult(R)
    Catch ex As Exception
      ___BRDebug.ReportError(Nothing, "couldn't find connection", ex)
      Return New BooleanResult(False, ex)
    Finally
      ' The exit trace runs for every path inside the Try, including the MFA refusal and
      ' exceptions. It does not run for the earlier blank-name return.
      Using _BRDedm As New DebugExitMethod(___BRDebug.DebugMode): End Using
    End Try
  End Function

End Class
