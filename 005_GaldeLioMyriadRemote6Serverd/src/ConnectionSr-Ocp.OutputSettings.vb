' Hub methods that let a remote client list the OCP outputs of a station, read the settings of one
' output and write output settings. Each read looks up the RemoteConnection for the SignalR
' connection id and refreshes its last-message date. It then checks in turn for a station, the
' OCP-management feature and a logged-in directory user, and only then calls the connection
' database's OcpStorage. Failures come back to the client as an ObjectResult rather than as a
' thrown exception. Storage errors are written to the connection log, and other errors go to
' ReportError.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports GaldeLio.MyriadRemote6.Core.Settings
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadDatabaseCore6.OCP.Outputs
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadDatabaseCore6.OCP.Events
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

#Region "References"
#Region "OCP Outputs"
    ''' <summary>
    ''' A negative stationId means the connection's current station is used, so -1 with rc.StationId
    ''' 3 reads station 3. The first check that fails returns no data with a message.
    ''' </summary>
    Public Async Function ReadOCPOutputInfos(stationId As Integer) As Task(Of ObjectResult(Of List(Of OCPOutputInfo))) Implements IOcpSr.ReadOCPOutputInfos
        DebugMethod()

        Try
            Dim rc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            rc.UpdateMessageReceivedDate()
            If stationId < 0 Then
                stationId = rc.StationId
            End If

            ' This second check catches the case where the connection has no station selected
            ' either.
            If (stationId < 0) Then
                DebugAppend(Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.DatabaseResources.NoStationSelectedText)
                Return New ObjectResult(Of List(Of OCPOutputInfo))(Nothing, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.DatabaseResources.NoStationSelectedText)
            End If

            If Not rc.CanRemoteManageOcp Then
                DebugAppend("Does not have CanRemoteManageOcp feature")
                Return New ObjectResult(Of List(Of OCPOutputInfo))(Nothing, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.RESStringResources.StationNotEnabledForRemoteOCPManagementText)
            End If

            ' CType of a Nothing user gives Nothing, and the ?. then counts it as not logged in. A
            ' user that is not a Contact makes CType throw, which the outer Catch handles.
            If rc.DirectoryDatabase Is Nothing OrElse CType(rc.MyriadUser, Global.GaldeLio.Directory6.Contact)?.DirectoryPermissions Is Nothing Then
                DebugAppend("Not logged in")
                Return New ObjectResult(Of List(Of OCPOutputInfo))(Nothing, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.GeneralResources.NotLoggedInText)
            End If

            Try

                ' The storage call already returns an ObjectResult, so it is passed back
                ' unchanged.
                Return Await rc.MyriadDatabase.OcpStorage.ReadOutputInfosAsync(stationId)

            Catch ex As Exception
                ' The full exception text is logged at Normal level. The exception is then
                ' returned inside the result so the hub call still completes.
                rc.AddToLog(String.Format(Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.FailedToReadOCPOutputInfosValueText, ex.ToString), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)
                Return New ObjectResult(Of List(Of OCPOutputInfo))(ex)
            End Try

        Catch ex As Exception
            ' This catches anything outside the storage call, including a failure in the
            ' connection lookup or the login cast.
            ReportError(Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True)
            Return New ObjectResult(Of List(Of OCPOutputInfo))(ex)
        Finally
            DebugEndMethod()
        End Try
    End Function

    ''' <summary>
    ''' Unlike the list read, this method takes no station argument and only checks that
    ''' rc.StationId is set. The reference must be positive, so 0 or -5 is rejected before the
    ''' feature and login checks run.
    ''' </summary>
    Public Async Function ReadOCPOutputSettings(reference As Integer) As Task(Of ObjectResult(Of OcpOutputSettingsBase)) Implements IOcpSr.ReadOCPOutputSettings
        DebugMethod()
        Await Task.CompletedTask

        Try

            Dim rc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            rc.UpdateMessageReceivedDate()

            If rc.StationId < 0 Then
                DebugAppend(Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.DatabaseResources.NoStationSelectedText)
                Return New ObjectResult(Of OcpOutputSettingsBase)(Nothing, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.DatabaseResources.NoStationSelectedText)
            End If

            If reference <= 0 Then
                DebugAppend("Invalid Output reference")
                Return New ObjectResult(Of OcpOutputSettingsBase)(Nothing, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.InvalidOutputReferenceText)
            End If

            If Not rc.CanRemoteManageOcp Then
                DebugAppend("Does not have CanRemoteManageOcp feature")
                Return New ObjectResult(Of OcpOutputSettingsBase)(Nothing, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.RESStringResources.StationNotEnabledForRemoteOCPManagementText)
            End If

            If rc.DirectoryDatabase Is Nothing OrElse CType(rc.MyriadUser, Global.GaldeLio.Directory6.Contact)?.DirectoryPermissions Is Nothing Then
                DebugAppend("Not logged in")
                Return New ObjectResult(Of OcpOutputSettingsBase)(Nothing, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.GeneralResources.NotLoggedInText)
            End If

            Try

                ' Whatever the storage returns, including Nothing, is wrapped as a success result.
                Dim outputSettings As OcpOutputSettingsBase = Await rc.MyriadDatabase.OcpStorage.ReadOutputSettingsAsync(reference)

                Return New ObjectResult(Of OcpOutputSettingsBase)(outputSettings)

            Catch ex As Exception
                rc.AddToLog(String.Format(Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.FailedToReadOCPOutputSettingsValueText, ex.ToString), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)
                Return New ObjectResult(Of OcpOutputSettingsBase)(ex)
            End Try

        Catch ex As Exception
            ReportError(Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True)
            Return New ObjectResult(Of OcpOutputSettingsBase)(ex)
        Finally
            DebugEndMethod()
        End Try
    End Function

    ''' <summary>
    ''' This method does no checks of its own. It forwards its arguments with Nothing for the extra
    ''' parameters, so all validation and the write itself happen in
    ''' WriteOCPOutputSettingsWithParams.
    ''' </summary>
    Public Async Function WriteOCPOutputSettings(stationId As Integer, reference As Integer, outputType As OCP.OutputTypeEnum, settings As Object) As Task(Of IntegerResult) Implements IOcpSr.WriteOCPOutputSettings
        Return Await WriteOCPOutputSettingsWithParams(stationId, reference, outputType, settings, Nothing)
    End Function
#End Region
#End Region
End Class
