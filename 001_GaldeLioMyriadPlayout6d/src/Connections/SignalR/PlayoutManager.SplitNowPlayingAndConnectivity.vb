Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Encoder1.Core
Imports GaldeLio.MyriadPlayout6d.My.Resources
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCore6.CoreClasses
Imports GaldeLio.MyriadCore6.Rendering
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Hubs

Namespace Connections.SignalR
    Partial Public Class PlayoutManager
        Inherits EngineManagerBase(Of IPlayoutManagerCallback)
        Implements IPlayoutManager


        ''' <summary>
        ''' Forwards now-playing events from a remote split player to that player's own connection,
        ''' and answers a client's connectivity calls: sign-in, server time, application version and
        ''' the list of open stations. The forwarder fetches the hub context on each call, returns
        ''' quietly when it is missing, and reports a failed send instead of throwing. Authenticate
        ''' passes the Default application type on to AuthenticateWithApplicationType. A successful
        ''' sign-in marks the connection as authenticated in AuthenticatedConnections and in the
        ''' caller state. StationGetOpenStations refuses any caller for whom IsAuthenticated is
        ''' false.
        ''' </summary>
        Private Sub HandleSendSplitNowPlayingInformation(sender As RemoteSplitPlayer, e As NowPlayingEventArgs)
            Using EnterExitTrace.Create()
                Try
                    Dim context = GlobalHost.ConnectionManager.GetHubContext(Of PlayoutManager, IPlayoutManagerCallback)()
                    If context Is Nothing Then Return

                    Call context.Clients.Client(sender.RemoteConnectionId).SetCurrentAndNextLogItemsByCallback(e)
                Catch ex As Exception
                    Call ReportError(String.Format(PlayoutStringResources.CallingRemoteSplitPlayer0ToSetNowPlayingInformationText, sender.RemoteConnectionId), ex)
                End Try
            End Using
        End Sub


#Region "Connections"


#Region "Connectivity"

        Public Async Function Authenticate(username As String, passwordMd5 As String) As Task(Of BooleanResult) Implements IPlayoutManager.Authenticate

            ' A caller that gives no application type counts as Default, so it is never registered
            ' as an Anywhere connection.
            Return Await AuthenticateWithApplicationType(username, passwordMd5, ClientApplicationTypeEnum.Default)

        End Function


        Public Async Function AuthenticateWithApplicationType(username As String,
                                                              passwordMd5 As String,
                                                              appType As ClientApplicationTypeEnum) As Task(Of BooleanResult) Implements IPlayoutManager.AuthenticateWithApplicationType

            ' Gives the method an Await even when the directory database is missing and the lookup
            ' is skipped.
            Await Task.CompletedTask

            ' The user must be one of the directory's, allowed to log in, with this password.
            Dim contact = If(My.Application?.DirectoryDatabase Is Nothing, Nothing, Await My.Application.DirectoryDatabase.ReadContactByLoginNameAsync(username, True))
            ' A missing directory database gives a Nothing contact, so the caller is refused.
            ' Password hashes that differ only in letter case still match.
            If contact Is Nothing OrElse Not contact.AllowLogin OrElse Not String.Equals(contact.PasswordMd5, passwordMd5, StringComparison.OrdinalIgnoreCase) Then
                Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
            End If

            ' Connection state is set only after every check has passed, so a refused caller's
            ' earlier flags stay as they were.
            AuthenticatedConnections(Context.ConnectionId) = True
            Me.Clients.CallerState.IsAuthenticated = True
            Me.Clients.CallerState.UserName = username
            Me.Clients.CallerState.ApplicationType = appType

            ' Only the two Anywhere application types are registered with the shared web service
            ' host. If the application or the host is missing, the null-conditional skips the
            ' call.
            Select Case appType
                Case ClientApplicationTypeEnum.AnywhereApplet,
                     ClientApplicationTypeEnum.AnywhereView

                    My.Application?.SharedWebServiceHost?.AddAnywhereConnection(Context.ConnectionId)

            End Select


            ' Telling the other clients is best effort: an exception here is swallowed, so the
            ' caller still gets a success result.
            Try
                Clients.Others.RemoteUserAuthenticated(username)
            Catch ex As Exception
            End Try

            Return New BooleanResult(True)

        End Function

        Public Async Function GetCurrentTime() As Task(Of IPlayoutManager.CurrentTimeResult) Implements IPlayoutManager.GetCurrentTime
            Await Task.CompletedTask

            ' Local time and UTC come from two separate reads, so they can differ by a moment
            ' beyond the zone offset.
            Return New IPlayoutManager.CurrentTimeResult() With {
                .CurrentTimeLocal = DateTime.Now,
                .CurrentTimeUtc = DateTime.UtcNow
            }

        End Function
#End Region

        ''' <summary>
        ''' Returns the front-end application version
        ''' </summary>
        Public Overrides Async Function GetApplicationVersion() As Task(Of ObjectResult(Of ApplicationVersion))
            Using EnterExitTrace.Create()
                Await Task.CompletedTask

                Try
                    ' The product and file versions come from the version resource of the resource
                    ' assembly's file, and AssemblyVersion comes from My.Application.Info. Any
                    ' failure becomes a failed result that carries the exception.
                    Dim version = FileVersionInfo.GetVersionInfo(System.Windows.Application.ResourceAssembly.Location)
                    Return New ObjectResult(Of ApplicationVersion)(New ApplicationVersion With
                    {
                        .AssemblyVersion = My.Application.Info.Version,
                        .InformationVersion = version.ProductVersion,
                        .FileVersion = version.FileVersion
                     })
                Catch ex As Exception
                    ReportError("failed to return version", ex)
                    Return New ObjectResult(Of ApplicationVersion)(ex)
                End Try
            End Using
        End Function


        Public Async Function StationGetOpenStations() As Task(Of ObjectResult(Of List(Of StationInfo))) Implements IPlayoutManager.StationGetOpenStations

            ' Sign-in is checked before stations, so an unauthenticated caller learns nothing
            ' about which stations are open.
            If Not IsAuthenticated() Then Return New ObjectResult(Of List(Of StationInfo))(Nothing, GeneralResources.NotAuthenticatedText)

            ' With no stations open, the result fails with a message rather than succeeding with
            ' an empty list.
            If My.Application.ActiveStations.Count = 0 Then Return New ObjectResult(Of List(Of StationInfo))(Nothing, PlayoutStringResources.NoStationsOpenText)

            Await Task.CompletedTask

            ' Gives the StationInfo of each active station, in the dictionary's enumeration order.
            Return New ObjectResult(Of List(Of StationInfo))(My.Application.ActiveStations.Select(Function(s) s.Value.StationInfo).ToList)

        End Function

#End Region


#Region "Logging"

#End Region


#Region "ContactInfos"

#End Region


    End Class

End Namespace
