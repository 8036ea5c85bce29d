' Implements the connection-level calls of a SignalR hub that serves remote editing clients:
' completing a login, logout, closing another session of the same user, keep-alive pings, version
' reporting and a few pass-through reads. Each public call finds the caller's RemoteConnection
' through RemoteConnectionManager by the hub's ConnectionId and refreshes its last-message date.
' It then works on that connection or on its ServiceInstance. Login completion joins the caller to
' a per-user group named "U:" plus the upper-cased login name, and Logout and disconnect leave
' that group and drop the ServiceInstance. Failures are mostly reported through ReportError and
' returned as failed result objects instead of being thrown.
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Web.Http
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Directory6
Imports GaldeLio.Directory6.ObjectTypes
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCore6.CoreClasses
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6.ObjectTypes
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IConnectionSr
    Implements IFavouritesSr, ISessionSr, ISecuritySr
    Implements INewsSr, INewsSr6
    Implements IReportsSr, IAnalysisSr, IImporterGroupsSr, ITasksSr
    Implements IStationSr
    Implements IDatabaseSr, IScheduleSr, IMediaSr, IPlayHistorySr, IDirectorySr, ILogSr
    Implements ICredentialsSr
    Implements IOcpSr, IVoiceTracksSr
    Implements IPlayoutManager

    ''' <summary>
    ''' Telemetry sink that receives the ReportClientVersion event with the client's software,
    ''' version and user agent.
    ''' </summary>
    Private _Metrics As ObjectWatcher

    ''' <summary>
    ''' Runs when SignalR drops the connection. It reuses Logout, so the caller leaves its per-user
    ''' group and its ServiceInstance is disconnected, and then it clears ServiceInstance. Any
    ''' exception, such as no connection being registered for the id, is swallowed so the base
    ''' handler still runs.
    ''' </summary>
    Public Overrides Function OnDisconnected(stopCalled As Boolean) As Task
        Try
            Dim client = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            client.UpdateMessageReceivedDate()

            If client IsNot Nothing Then
                'maybe? disconnect this user object(s)
                Logout()

                ' Logout clears this on its success path. Setting it here as well covers a Logout
                ' that ended in its own catch before clearing it.
                client.ServiceInstance = Nothing
            End If
        Catch ex As Exception
            'no remote? no problem
        End Try
        Return MyBase.OnDisconnected(stopCalled)
    End Function

    ''' <summary>
    ''' Looks the connection up again by its id. The result is discarded and any failure is ignored,
    ''' so reconnection never fails in this handler.
    ''' </summary>
    Public Overrides Function OnReconnected() As Task

        Dim key = Context.ConnectionId
        Try
            RemoteConnectionManager.GetFromSessionId(key)
        Catch ex As Exception

        End Try

        Return MyBase.OnReconnected()
    End Function

    ''' <summary>
    ''' Prefers the x-real-ip header, as forwarded by a proxy, over the OWIN server variables. With
    ''' the header the port is 0, because the header carries only an address. Returns Nothing when
    ''' neither source gives a parsable address or when anything throws.
    ''' </summary>
    Private Function GetRemoteEndpoint() As System.Net.IPEndPoint
        Dim remoteEndPoint As System.Net.IPEndPoint = Nothing
        Try
            Dim remoteAddressS As String = ""
            Try
                ' A missing header reads as Nothing, which VB string comparison treats as empty,
                ' so the test is true only for a non-empty value.
                If Me.Context.Headers("x-real-ip") > "" Then remoteAddressS = Me.Context.Headers("x-real-ip")
            Catch ex As Exception

            End Try

            If Not String.IsNullOrWhiteSpace(remoteAddressS) Then
                Dim ipAddress As System.Net.IPAddress = Nothing
                If System.Net.IPAddress.TryParse(remoteAddressS, ipAddress) Then
                    remoteEndPoint = New Net.IPEndPoint(ipAddress, 0)
                End If
            Else
                ' Falls back to the OWIN environment keys that hold the direct peer's address and
                ' port.
                If Me.Context.Request.Environment.TryGetValue("server.RemoteIpAddress", remoteAddressS) Then
                    Dim remotePortS As String = ""
                    Me.Context.Request.Environment.TryGetValue("server.RemotePort", remotePortS)
                    Dim ipAddress As System.Net.IPAddress = Nothing
                    If System.Net.IPAddress.TryParse(remoteAddressS, ipAddress) Then
                        ' Val turns the port text into a number and gives 0 for missing or
                        ' non-numeric text. For example, "51234" gives 51234 and "" gives 0.
                        remoteEndPoint = New Net.IPEndPoint(ipAddress, CInt(Val(remotePortS)))
                    End If
                End If
            End If

        Catch ex As Exception

        End Try

        Return remoteEndPoint

    End Function




    ''' <summary>
    ''' Creates the RemoteConnection for a new login through ConnectInternal, then fills in what the
    ''' hub can see: endpoint, session id, application type, user agent, per-user group and
    ''' transport name. Only a null client produces a failed result. Each later step swallows its
    ''' own errors, so a missing header or query value never blocks the login.
    ''' </summary>
    Private Function CompleteLoginInternal(userName As String, appType As ClientApplicationTypeEnum, sessionId As String, remoteEndPoint As System.Net.IPEndPoint) As ObjectResult(Of RemoteConnection)

        If bDEBUG Then EnterMethod2()

        '# Create a new connection object.
        Dim client = (New RemoteEditServerInstance).ConnectInternal(userName, appType, sessionId)

        If client Is Nothing Then
            If bDEBUG Then ExitMethod2(, "Failed to perform connection startup")
            Return New ObjectResult(Of RemoteConnection) With {.FailMessage = RemoteResources.CouldNotCreateConnectionErrorText}
        End If

        ' The endpoint may be Nothing when no address could be parsed.
        client.RemoteEndpoint = remoteEndPoint

        client.SessionId = sessionId
        client.UpdateMessageReceivedDate()
        client.ClientApplicationType = appType
        Try
            ' True when the request host contains the remote-access domain suffix, compared
            ' without case, so "a.REMOTEACCESS.EXAMPLE" matches. An unreadable URL leaves the flag
            ' False.
            client.IsViaMyriadAnywhere = Context.Request.Url.Host.IndexOf(".remoteaccess.example", StringComparison.InvariantCultureIgnoreCase) >= 0
        Catch ex As Exception
            client.IsViaMyriadAnywhere = False
        End Try

        ' A user agent already set on the connection is kept. The header fills it only when it is
        ' empty.
        If String.IsNullOrWhiteSpace(client.ClientUserAgent) Then
            Try
                client.ClientUserAgent = Me.Context.Headers("user-agent")
            Catch ex As Exception

            End Try
        End If
        Try
            ' Groups every session of one login under a single name, e.g. login "jsmith" gives
            ' "U:JSMITH". A connection without a user gives just "U:". Logout removes the same
            ' name.
            Me.Groups.Add(sessionId, "U:" & client?.MyriadUser?.LoginName?.ToUpper)
        Catch ex As Exception

        End Try

        Try

            ' Records the SignalR transport the client negotiated, taken from the transport query
            ' value and formatted with a resource string.
            Dim connectedVia As String = String.Format(RemoteResources.ConnectedViaValueText, Me.Context.QueryString("transport"))
            client.RemoteLocationNotes = connectedVia
        Catch ex As Exception
        End Try

        If bDEBUG Then ExitMethod2()
        Return New ObjectResult(Of RemoteConnection)(client)

    End Function



    ''' <summary>
    ''' Ends only the remote side. It leaves the per-user group and disconnects and drops the
    ''' ServiceInstance, but does not remove the RemoteConnection from RemoteConnectionManager here.
    ''' An unknown connection id is reported and returned as a failed VoidResult.
    ''' </summary>
    Public Function Logout() As VoidResult Implements IConnectionSr.Logout
        If bDEBUG Then EnterMethod2()
        Try
            'log user off? or just close the remote connection...
            Dim client = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            client.UpdateMessageReceivedDate()

            Try
                ' The group name is built exactly as at login, and it must match for the removal
                ' to find the membership.
                Me.Groups.Remove(Me.Context.ConnectionId, "U:" & client?.MyriadUser?.LoginName?.ToUpper)

            Catch ex As Exception

            End Try

            ' The null check lets a connection whose ServiceInstance is already gone pass through
            ' without error.
            If client IsNot Nothing Then
                client.ServiceInstance?.Disconnect()
                client.ServiceInstance = Nothing
            End If

            Return New VoidResult

        Catch ex As Exception
            ReportError(, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New VoidResult(ex)
        Finally
            If bDEBUG Then ExitMethod2()
        End Try
    End Function

    ''' <summary>
    ''' Lets a user end another of their own sessions, found by its session id. The target must
    ''' carry the same MyriadUser reference as the caller; then its reconnect key is removed and its
    ''' ServiceInstance is disconnected. A blank id, an unknown session or a different user returns
    ''' False with a reason. The caller's own session is left as it is.
    ''' </summary>
    Public Function CloseOtherSession(sessionId As String) As BooleanResult Implements IConnectionSr.CloseOtherSession
        If bDEBUG Then EnterMethod2()
        If String.IsNullOrWhiteSpace(sessionId) Then
            If bDEBUG Then ExitMethod2(, "Invalid sessionId")
            Return New BooleanResult(False, RemoteResources.InvalidSessionIdText)
        End If
        Try
            'log user off? or just close the remote connection...
            Dim client As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            client.UpdateMessageReceivedDate()

            Dim otherClient As RemoteConnection
            Try
                otherClient = RemoteConnectionManager.GetFromSessionId(sessionId)
                If otherClient Is Nothing Then
                    If bDEBUG Then ExitMethod2(, "Session not found")
                    Return New BooleanResult(False, RemoteResources.ThatSessionCouldNotBeFoundText)
                End If
                'Check they are closing their own session.
                If otherClient.MyriadUser.Reference <> client.MyriadUser.Reference Then
                    If bDEBUG Then ExitMethod2(, "Not the same user")
                    Return New BooleanResult(False, RemoteResources.NotAbleToCloseSessionsByOtherUsersText)
                End If
                client.AddToLog(String.Format(RemoteResources.UserValueIsClosingTheirOtherSessionText, client.MyriadUser.LoginName, (sessionId)), LogSourceEnum.App, LoggingLevelEnum.Info)

                Try
                    ' Drops the other session's reconnect key before disconnecting it. Failures
                    ' here are ignored, so the disconnect still happens.
                    RemoteEditEngine.Current.RemoveUserReconnectKey(otherClient.MyriadUser?.LoginName, otherClient.UserReconnectKey)
                Catch ex As Exception

                End Try

                otherClient.ServiceInstance?.Disconnect()
                otherClient.ServiceInstance = Nothing

                Return New BooleanResult(True)
            Catch ex As Exception
                'this shoudn't go wrong.
                ExitMethod2(, "Session not found")
                ' Any exception in the lookup or the checks, such as either connection lacking a
                ' user, ends here and is answered as "session not found".
                Return New BooleanResult(False, RemoteResources.ThatSessionCouldNotBeFoundText)
            End Try
        Catch ex As Exception
            ReportError(, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New BooleanResult(ex)
        Finally
            If bDEBUG Then ExitMethod2()
        End Try
    End Function

    ''' <summary>
    ''' Keep-alive call that only refreshes the caller's last-message date. Because of the
    ''' null-conditional call, an unregistered id passes silently and still returns success.
    ''' </summary>
    Public Function Ping() As VoidResult Implements IConnectionSr.Ping
        Try
            Dim client = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            client?.UpdateMessageReceivedDate()

            Return New VoidResult

        Catch ex As Exception
            ReportError(, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New VoidResult(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the server's local zone together with its offset at this instant, which includes any
    ''' daylight-saving shift now in force. For example, a zone with a zero standard offset reports
    ''' +01:00 during its summer time.
    ''' </summary>
    Public Function ApplicationGetLocalTimeZoneInfo() As IConnectionSr.TimeZoneResult Implements IConnectionSr.ApplicationGetLocalTimeZoneInfo
        Return New IConnectionSr.TimeZoneResult With {
            .TimeZoneInfo = TimeZoneInfo.Local,
            .CurrentUtcOffset = TimeZoneInfo.Local.GetUtcOffset(Date.UtcNow)
        }

    End Function

    ''' <summary>
    ''' Builds version data from the running application: the assembly version from My.Application,
    ''' and the product and file versions from the file at ResourceAssembly's location. It also
    ''' records whether Azure storage is connected. On failure it returns Nothing rather than a
    ''' failed result, so callers must handle a null reply.
    ''' </summary>
    Public Function ApplicationGetVersion() As ObjectResult(Of ApplicationVersion) Implements IConnectionSr.ApplicationGetVersion
        If bDEBUG Then EnterMethod2()
        Try
            Dim info = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Windows.Application.ResourceAssembly.Location)
            Dim v As New ApplicationVersion

            v.AssemblyVersion = My.Application.Info.Version.ToString
            v.InformationVersion = info.ProductVersion
            v.FileVersion = info.FileVersion
            v.ApplicationType = RemoteApplicationVersion.ApplicationTypeEnum.Server
            v.IsCloudBased = AzureStorage.IsConnected

            Return New ObjectResult(Of ApplicationVersion)(v)

        Catch ex As Exception
            ReportError("failed to return version", ex, True)
            Return Nothing
        Finally
            If bDEBUG Then ExitMethod2()
        End Try
    End Function

    ''' <summary>
    ''' Overload for callers that send no user agent. It defers to the full form with Nothing.
    ''' </summary>
    Public Function ReportClientVersion(clientSoftware As String, clientSoftwareVersion As String) As VoidResult Implements IConnectionSr.ReportClientVersion
        Return ReportClientVersion(clientSoftware, clientSoftwareVersion, Nothing)
    End Function

    ''' <summary>
    ''' Report what version of software the client is using. Allow us to consider older versions.
    ''' </summary>
    Public Function ReportClientVersion(clientSoftware As String, clientSoftwareVersion As String, clientUserAgent As String) As VoidResult Implements IConnectionSr.ReportClientVersion
        ' Stores the client's software name and version on the connection and fills an empty user
        ' agent from the argument or the request header. It then logs the connection summary,
        ' tracks a metrics event and queues a directory event for the user. An unknown connection
        ' does nothing and still returns success.
        If bDEBUG Then EnterMethod2()
        Try
            Dim client = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            If client IsNot Nothing Then
                client.UpdateMessageReceivedDate()
                client.ClientSoftware = clientSoftware
                client.ClientSoftwareVersionString = clientSoftwareVersion
                If String.IsNullOrWhiteSpace(client.ClientUserAgent) Then
                    Try
                        Try
                            If String.IsNullOrWhiteSpace(clientUserAgent) Then
                                clientUserAgent = Me.Context.Headers("user-agent")
                            End If
                        Catch ex As Exception

                        End Try
                        'but don't set client user agent to nothing, if it was set to "" before.
                        client.ClientUserAgent = If(clientUserAgent, "")
                    Catch ex As Exception

                    End Try
                End If
                client.AddToLog(String.Format(RemoteResources.ReportedClientVersionValueText, client.ConnectionTypeSummary))

                Dim properties As Dictionary(Of String, String) = New Dictionary(Of String, String)()
                Dim metrics As Dictionary(Of String, Double) = New Dictionary(Of String, Double)()
                properties("clientSoftware") = clientSoftware
                properties("clientSoftwareVersion") = clientSoftwareVersion
                properties("clientUserAgent") = client.ClientUserAgent
                ' All three values go in as properties; the metrics dictionary is sent empty.
                _Metrics.TrackEvent("ReportClientVersion", properties, metrics)

                ' The directory event carries the user's reference, a reported-ok status and the
                ' system-event flag. The connection summary is appended to any existing notes.
                Dim directoryEventItem As New EventItem(201, 12) With {
                    .ContactReference = client.MyriadUser.Reference
                }
                With directoryEventItem
                    .Notes &= client.ConnectionTypeSummary
                    .Status = DirectoryEventStatusEnum.ReportedOk
                    .IsSystemEvent = True
                End With
                ' The returned task is not awaited. The method therefore returns before the event
                ' is stored, and a later failure there does not reach this method's catch.
                client.DirectoryDatabase.AddEventAsync(directoryEventItem)
            End If

            Return New VoidResult

        Catch ex As Exception
            ReportError(, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New VoidResult(ex)
        Finally
            If bDEBUG Then ExitMethod2()
        End Try
    End Function

    ''' <summary>
    ''' Returns the engine-wide enabled feature set, which is the same for every caller. The
    ''' connection lookup only refreshes the caller's activity; a failed lookup lands in the catch
    ''' and yields a failed result.
    ''' </summary>
    Public Function ReadEnabledRESFeatures() As ObjectResult(Of IConnectionSr.EnabledRESFeaturesInfo) Implements IConnectionSr.ReadEnabledRESFeatures
        If bDEBUG Then EnterMethod2()
        Try
            Dim client = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            client.UpdateMessageReceivedDate()

            Return New ObjectResult(Of IConnectionSr.EnabledRESFeaturesInfo)(RemoteEditEngine.Current.EnabledFeatures)

        Catch ex As Exception
            ReportError(, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of IConnectionSr.EnabledRESFeaturesInfo)(ex)
        Finally
            If bDEBUG Then ExitMethod2()
        End Try
    End Function

    ''' <summary>
    ''' Close the station.
    ''' </summary>
    Public Sub CloseStation() Implements IConnectionSr.CloseStation
        ' Forwards to the connection's ServiceInstance. As a Sub it returns nothing, so errors,
        ' such as a connection whose ServiceInstance was cleared by Logout, are only reported on
        ' the server.
        If bDEBUG Then EnterMethod2()
        Try
            Dim client = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            client.UpdateMessageReceivedDate()

            client.ServiceInstance.CloseStation()

        Catch ex As Exception
            ReportError(, RESStringResources.CouldntFindConnectionErrorText, ex)
        Finally
            If bDEBUG Then ExitMethod2()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the MyriadUser attached to the caller's connection. With debugging on, the result
    ''' line calls ToString on that user before it is returned.
    ''' </summary>
    Public Function GetCurrentMyriadUser() As ObjectResult(Of MyriadUser) Implements IConnectionSr.GetCurrentMyriadUser
        If bDEBUG Then EnterMethod2()
        Try
            Dim client = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            client.UpdateMessageReceivedDate()

            Dim result = client.MyriadUser
            If bDEBUG Then Append2(___BRDebug.DebugMode, $"Result: {result.ToString}")

            Return New ObjectResult(Of MyriadUser)(result)

        Catch ex As Exception
            ReportError(, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of MyriadUser)(ex)
        Finally
            If bDEBUG Then ExitMethod2()
        End Try
    End Function

    ''' <summary>
    ''' Passes the media id to the connection's ServiceInstance and wraps the returned UTC date.
    ''' Lookup or service failures come back as a failed result.
    ''' </summary>
    Public Function ReadMediaLocationLastModifiedUtc(mediaId As Integer) As ObjectResult(Of Date) Implements IMediaSr.ReadMediaLocationLastModifiedUtc
        If bDEBUG Then EnterMethod2()
        Try
            Dim client = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            client.UpdateMessageReceivedDate()

            Dim result = client.ServiceInstance.ReadMediaLocationLastModifiedUtc(mediaId)
            If bDEBUG Then Append2(___BRDebug.DebugMode, $"Result: {result.ToString}")

            Return New ObjectResult(Of Date)(result)

        Catch ex As Exception
            ReportError(, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of Date)(ex)
        Finally
            If bDEBUG Then ExitMethod2()
        End Try
    End Function

End Class
