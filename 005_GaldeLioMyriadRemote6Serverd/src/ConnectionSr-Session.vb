' The method returns details of the active remote sessions, but only to a caller who passes a
' fixed series of access checks. Those checks are, in order: a station must be selected, the
' station must allow remote administration, the user must be logged in with loaded permissions,
' and the user must hold the CanEditApplicationSettings permission. The first check that fails
' appends its reason to the method trace and returns a failure with a user-facing message. Only
' then is the edit engine asked for all sessions.
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources

Partial Public Class ConnectionSr

    Public Function GetSessions() As ObjectResult(Of List(Of SessionInformation)) Implements ISessionSr.GetSessions
        Dim Enter = EnterMethod()
        Try
            Dim Connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId) 'Find connection from this call
            Connection.UpdateMessageReceivedDate()
            ' Only negative ids mean no station is selected, so a StationId of 0 passes this
            ' check.
            If Connection.StationId < 0 Then Enter.Append(MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText) : Return New ObjectResult(Of List(Of SessionInformation))(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText)
            If Not Connection.CanRemoteAdminister Then Enter.Append("Does not have CanRemoteAdminister feature") : Return New ObjectResult(Of List(Of SessionInformation))(Nothing, RESStringResources.StationNotEnabledForRemoteAdministrationText)
            ' With the null-conditional operator, a missing user and a missing permission set both
            ' count as not logged in. This check must stay ahead of the next one, which
            ' dereferences both.
            If Connection.DirectoryDatabase Is Nothing OrElse Connection.MyriadUser?.MyriadPermissions Is Nothing Then Enter.Append("Not logged in") : Return New ObjectResult(Of List(Of SessionInformation))(Nothing, Localisation.My.Resources.GeneralResources.NotLoggedInText)
            If Not Connection.MyriadUser.MyriadPermissions.General.CanEditApplicationSettings Then Enter.Append("Doesn't have CanEditApplicationSettings permissions") : Return New ObjectResult(Of List(Of SessionInformation))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DontHavePermissionsToSeeActiveConnectionsNeedCanEditApplicationSettingsPermissionsText)

            Try
                Dim Sessions = RemoteEditEngine.Current.GetAllSessionInformation(True)
                Return New ObjectResult(Of List(Of SessionInformation))(Sessions)
            Catch ex As Exception
                ' A failure inside the edit engine is returned to the caller without ReportError.
                ' Only failures in the outer block are reported.
                Return New ObjectResult(Of List(Of SessionInformation))(ex)
            End Try
        Catch ex As Exception
            Dim FailMessage = ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            ' Here the message returned by ReportError is copied onto the result's FailMessage, so
            ' the client sees the reported text.
            Return New ObjectResult(Of List(Of SessionInformation))(ex) With {.FailMessage = FailMessage}
        Finally
            ExitMethod(Enter)
        End Try
    End Function

End Class
