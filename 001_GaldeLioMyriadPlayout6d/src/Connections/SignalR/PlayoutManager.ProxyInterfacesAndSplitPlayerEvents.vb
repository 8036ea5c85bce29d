' Serves remote SignalR clients of the playout hub: it reads a media item's image file, reports
' the selected station's QAE items, subscribes or unsubscribes a connection to that station's
' group, and returns SmartInfo reports, then relays split player events to one client. Each public
' hub method checks authentication first, then looks up its state (the application's open
' database, the station from GetSelectedStation, or a SmartInfo engine) and stops at the first
' missing piece. Failures come back as an ObjectResult or BooleanResult that carries a message or
' exception, so the client gets a result instead of a hub error. The split player handlers take a
' hub context from GlobalHost and call back only the connection recorded on the sending
' RemoteSplitPlayer.
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo
Imports GaldeLio.Localisation
Imports Microsoft.AspNet.SignalR

Namespace Connections.SignalR
    Partial Public Class PlayoutManager
        Inherits EngineManagerBase(Of IPlayoutManagerCallback)
        Implements IPlayoutManager


#Region "Media Interface"

        ''' <summary>
        ''' Returns the raw bytes of a media item's image, read straight from disk. A missing image
        ''' gives an empty ObjectResult with no message, so callers can tell it apart from the
        ''' authentication and database errors, which carry text.
        ''' </summary>
        Public Function MediaReadImage(mediaId As Integer, imageType As MediaImage.ImageTypeEnum) As ObjectResult(Of Byte()) Implements IMediaImage.MediaReadImage

            EnterMethod2(, String.Format("mediaId: {0}, imageType: {1}", mediaId, imageType.ToString))

            If IsAuthenticated() = False Then
                ExitMethod2(, My.Resources.GeneralResources.NotAuthenticatedText)
                Return New ObjectResult(Of Byte())(Nothing, My.Resources.GeneralResources.NotAuthenticatedText)
            End If

            Dim wpfApp = My.Application
            If wpfApp?.MyriadDatabase Is Nothing Then
                ExitMethod2(, My.Resources.DatabaseResources.NoDatabaseOpenText)
                Return New ObjectResult(Of Byte())(Nothing, My.Resources.DatabaseResources.NoDatabaseOpenText)
            End If

            ' Only the first entry's Location is used. With three images for mediaId 42, only
            ' rsp(0)'s file is read.
            Dim rsp = wpfApp.MyriadDatabase.Media.ReadItemImages(mediaId, True)
            If rsp Is Nothing OrElse rsp.Count = 0 Then
                ExitMethod2(, "no image")
                Return New ObjectResult(Of Byte())
            End If

            Dim imagePath = rsp(0).Location
            If String.IsNullOrWhiteSpace(imagePath) Then
                ExitMethod2(, "no image")
                Return New ObjectResult(Of Byte())
            End If

            ' Each of these checks gives the same empty result, so a blank path, a file that does
            ' not exist and a media item with no images look alike to the client.
            If CheckFileExists(imagePath) = False Then
                ExitMethod2(, "no image")
                Return New ObjectResult(Of Byte())
            End If

            ' A file that passes the existence check can still fail to read, for example if it is
            ' locked or deleted in between. The exception is returned inside the result instead of
            ' being thrown to the client.
            Try
                Dim bytes = IO.File.ReadAllBytes(imagePath)
                ExitMethod2(, "returning image")
                Return New ObjectResult(Of Byte())(bytes)
            Catch ex As Exception
                ExitMethod2(, "failed to read image")
                Return New ObjectResult(Of Byte())(ex)
            End Try

        End Function


#End Region

#Region "QAE Interface"

        ''' <summary>
        ''' Wraps the selected station's active QAE items in a new QaeItems. Unlike the other hub
        ''' methods here, it makes no EnterMethod2 or ExitMethod2 calls.
        ''' </summary>
        Public Function QaeGetCurrentItems() As ObjectResult(Of QaeItems) Implements IQaeProxy.QaeGetCurrentItems

            If IsAuthenticated() = False Then
                Return New ObjectResult(Of QaeItems)(Nothing, My.Resources.GeneralResources.NotAuthenticatedText)
            End If

            Dim wpfApp = My.Application
            If wpfApp?.MyriadDatabase Is Nothing Then
                Return New ObjectResult(Of QaeItems)(Nothing, My.Resources.DatabaseResources.NoDatabaseOpenText)
            End If

            ' Checks run in this order: authentication, open database, selected station, then QAE
            ' state. The first one that fails decides the message the client sees.
            Dim pi As ActiveStationInfo = GetSelectedStation()
            If pi Is Nothing Then
                Return New ObjectResult(Of QaeItems)(Nothing, My.Resources.DatabaseResources.StationNotOpenText)
            End If

            Dim qae = pi.Qae
            ' A station whose Qae object exists but has no QaeState is treated the same as one
            ' with no Qae at all.
            If qae?.QaeState Is Nothing Then
                Return New ObjectResult(Of QaeItems)(Nothing, My.Resources.PlayoutStringResources.NoQaeText)
            End If

            With qae
                Dim activeItems As QaeItems = New QaeItems(.ActiveItems.QaeItems, False)

                Return New ObjectResult(Of QaeItems)(activeItems)
            End With

        End Function

        ''' <summary>
        ''' Adds the calling connection to the SignalR group named after the selected station's id.
        ''' Anything the server sends to that group then reaches this client. QaeStopEvents undoes
        ''' this.
        ''' </summary>
        Public Function QaeStartEvents() As BooleanResult Implements IQaeProxy.QaeStartEvents

            EnterMethod2()

            If IsAuthenticated() = False Then
                ExitMethod2(, My.Resources.GeneralResources.NotAuthenticatedText)
                Return New BooleanResult(False, My.Resources.GeneralResources.NotAuthenticatedText)
            End If

            Dim pi = GetSelectedStation()
            If pi Is Nothing Then
                ExitMethod2(, "Selected Station not found")
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.SelectedStationNotFoundText)
            End If


            Try
                ' The group name comes from SharedFn.GetStationGroupName. QaeStopEvents removes
                ' the connection with the same call, so both methods must keep building the name
                ' the same way or the removal will not match.
                Groups.Add(Context.ConnectionId, SharedFn.GetStationGroupName(pi.StationInfo.StationId))

                ExitMethod2()
                Return New BooleanResult(True)
            Catch ex As Exception
                ExitMethod2(, "Failed " & ex.Message)
                Return New BooleanResult(False, ex)
            End Try

        End Function


        Public Function QaeStopEvents() As BooleanResult Implements IQaeProxy.QaeStopEvents
            EnterMethod2()

            If IsAuthenticated() = False Then
                ExitMethod2(, My.Resources.GeneralResources.NotAuthenticatedText)
                Return New BooleanResult(False, My.Resources.GeneralResources.NotAuthenticatedText)
            End If

            Dim pi = GetSelectedStation()
            If pi Is Nothing Then
                ExitMethod2(, "Selected Station not found")
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.SelectedStationNotFoundText)
            End If

            Try
                ' If the connection was never added, removing it from the group does nothing. The
                ' exception path only reports a failure of the call itself.
                Groups.Remove(Context.ConnectionId, SharedFn.GetStationGroupName(pi.StationInfo.StationId))

                ExitMethod2()
                Return New BooleanResult(True)
            Catch ex As Exception
                ExitMethod2(, "Failed " & ex.Message)
                Return New BooleanResult(False, ex)
            End Try

        End Function

#End Region

        'smartinfo
        Public Function SmartInfoGetCurrentItem() As ObjectResult(Of SmartInfoItem) Implements ISmartInfoProxy.SmartInfoGetCurrentItem

            If IsAuthenticated() = False Then
                Return New ObjectResult(Of SmartInfoItem)(Nothing, My.Resources.GeneralResources.NotAuthenticatedText)
            End If

            ' The SmartInfo engine comes from the selected station's web service host, or from the
            ' application's shared host only when no station is selected. If a station is selected
            ' but its host has no engine, the shared host is not tried and the method returns the
            ' not-available message.
            Dim seg As SmartInfoEngine = Nothing
            Dim pi As ActiveStationInfo = GetSelectedStation()
            If pi IsNot Nothing Then
                seg = pi.WebServiceHost.SmartInfoEngine
            Else
                Dim wpfApp = My.Application
                seg = wpfApp?.SharedWebServiceHost?.SmartInfoEngine
            End If

            If seg Is Nothing Then
                Return New ObjectResult(Of SmartInfoItem)(Nothing, My.Resources.PlayoutStringResources.SmartinfoNotAvailableText)
            End If

            ' Returns whatever item the engine holds right now, which may be Nothing if it has not
            ' produced one yet.
            Return New ObjectResult(Of SmartInfoItem)(seg.SmartInfo)

        End Function

        Public Function SmartInfoGetCurrentWeather() As ObjectResult(Of Weather.WeatherReport) Implements ISmartInfoProxy.SmartInfoGetCurrentWeather

            If IsAuthenticated() = False Then
                Return New ObjectResult(Of Weather.WeatherReport)(Nothing, My.Resources.GeneralResources.NotAuthenticatedText)
            End If

            Dim seg As SmartInfoEngine = Nothing
            Dim pi As ActiveStationInfo = GetSelectedStation()
            If pi IsNot Nothing Then
                seg = pi.WebServiceHost.SmartInfoEngine
            Else
                Dim wpfApp = My.Application
                seg = wpfApp?.SharedWebServiceHost?.SmartInfoEngine
            End If

            If seg Is Nothing Then
                Return New ObjectResult(Of Weather.WeatherReport)(Nothing, My.Resources.PlayoutStringResources.SmartinfoNotAvailableText)
            End If

            ' Same engine lookup as SmartInfoGetCurrentItem. Only the property read from the
            ' engine differs.
            Return New ObjectResult(Of Weather.WeatherReport)(seg.SmartInfoWeatherReport)

        End Function

        Public Function SmartInfoGetCurrentTraffic() As ObjectResult(Of Traffic.TrafficReport) Implements ISmartInfoProxy.SmartInfoGetCurrentTraffic

            If IsAuthenticated() = False Then
                Return New ObjectResult(Of Traffic.TrafficReport)(Nothing, My.Resources.GeneralResources.NotAuthenticatedText)
            End If

            Dim seg As SmartInfoEngine = Nothing
            Dim pi As ActiveStationInfo = GetSelectedStation()
            If pi IsNot Nothing Then
                seg = pi.WebServiceHost.SmartInfoEngine
            Else
                Dim wpfApp = My.Application
                seg = wpfApp?.SharedWebServiceHost?.SmartInfoEngine
            End If

            If seg Is Nothing Then
                Return New ObjectResult(Of Traffic.TrafficReport)(Nothing, My.Resources.PlayoutStringResources.SmartinfoNotAvailableText)
            End If

            ' Returns the engine's latest traffic report as it stands. No refresh is requested.
            Return New ObjectResult(Of Traffic.TrafficReport)(seg.LatestTrafficReport)

        End Function

        Public Function SmartInfoGetCurrentCustomReport(tabNumber As Integer) As ObjectResult(Of Custom.CustomTabReport) Implements ISmartInfoProxy.SmartInfoGetCurrentCustomReport

            If IsAuthenticated() = False Then
                Return New ObjectResult(Of Custom.CustomTabReport)(Nothing, My.Resources.GeneralResources.NotAuthenticatedText)
            End If

            Dim seg As SmartInfoEngine = Nothing
            Dim pi As ActiveStationInfo = GetSelectedStation()
            If pi IsNot Nothing Then
                seg = pi.WebServiceHost.SmartInfoEngine
            Else
                Dim wpfApp = My.Application
                seg = wpfApp?.SharedWebServiceHost?.SmartInfoEngine
            End If

            If seg Is Nothing Then
                Return New ObjectResult(Of Custom.CustomTabReport)(Nothing, My.Resources.PlayoutStringResources.SmartinfoNotAvailableText)
            End If

            ' Only tab 1 has a report. Any other tabNumber, such as 0 or 2, gets an empty result
            ' with no error message, which looks the same as a tab that has no data.
            Select Case tabNumber
                Case 1
                    Return New ObjectResult(Of Custom.CustomTabReport)(seg.LatestCustomTab1Report)
                Case Else
                    Return New ObjectResult(Of Custom.CustomTabReport)
            End Select

        End Function

#Region "Split Player Events"

        ''' <summary>
        ''' This handler is called from a RemoteSplitPlayer event, outside any hub call, so there is
        ''' no hub instance Context. It gets the hub context from GlobalHost's connection manager to
        ''' reach clients.
        ''' </summary>
        Private Shared Sub HandleSendSplitGroupAction(sender As RemoteSplitPlayer, e As SplitGroupActionEventArgs)

            EnterMethod2()

            Try

                'ask callback service context
                Dim context = GlobalHost.ConnectionManager.GetHubContext(Of PlayoutManager, IPlayoutManagerCallback)()
                If context Is Nothing Then
                    ExitMethod2(, "Cannot get basic SignalR Context")
                    Exit Sub
                End If

                'we know which client is subscribed, so we can call directly on it
                context.Clients.Client(sender.RemoteConnectionId).SplitGroupActionByCallback(e)

            Catch ex As Exception
                ' A failed callback is reported and not rethrown, so the event source that raised
                ' SendSplitGroupAction is not interrupted.
                ReportError(String.Format(My.Resources.PlayoutStringResources.CallingRemoteSplitPlayer0ToSendSplitGroupActionText, sender.RemoteConnectionId), ex, True)
            Finally
                ExitMethod2()
            End Try

        End Sub

        ''' <summary>
        ''' Same relay pattern as HandleSendSplitGroupAction, here for break actions and the
        ''' client's SplitBreakActionByCallback.
        ''' </summary>
        Private Shared Sub HandleSendSplitBreakAction(sender As RemoteSplitPlayer, e As SplitBreakActionEventArgs)

            EnterMethod2()

            Try

                'ask callback service context
                Dim context = GlobalHost.ConnectionManager.GetHubContext(Of PlayoutManager, IPlayoutManagerCallback)()
                If context Is Nothing Then
                    ExitMethod2(, "Cannot get basic SignalR Context")
                    Exit Sub
                End If

                'we know which client is subscribed, so we can call directly on it
                context.Clients.Client(sender.RemoteConnectionId).SplitBreakActionByCallback(e)

            Catch ex As Exception
                ReportError(String.Format(My.Resources.PlayoutStringResources.CallingRemoteSplitPlayer0ToSendSplitGroupActionText, sender.RemoteConnectionId), ex, True)
            Finally
                ExitMethod2()
            End Try

        End Sub


        ''' <summary>
        ''' Same relay as the split action handlers, but declared as an instance method. It passes
        ''' the show information to SetCurrentShowInformationByCallback on the split player's own
        ''' connection.
        ''' </summary>
        Private Sub HandleSendCurrentShowInformation(sender As RemoteSplitPlayer, e As ShowInformationEventArgs)

            EnterMethod2()

            Try

                'ask callback service context
                Dim context = GlobalHost.ConnectionManager.GetHubContext(Of PlayoutManager, IPlayoutManagerCallback)()
                If context Is Nothing Then
                    ExitMethod2(, "Cannot get basic SignalR Context")
                    Exit Sub
                End If

                'we know which client is subscribed, so we can call directly on it
                context.Clients.Client(sender.RemoteConnectionId).SetCurrentShowInformationByCallback(e)

            Catch ex As Exception
                ReportError(String.Format(My.Resources.PlayoutStringResources.CallingRemoteSplitPlayer0ToSetCurrentShowInformationText, sender.RemoteConnectionId), ex, True)
            Finally
                ExitMethod2()
            End Try

        End Sub

        ''' <summary>
        ''' Forwards a social media message to the client connection behind the sending split
        ''' player, using the same hub context lookup and error reporting as the other relays.
        ''' </summary>
        Private Sub HandleSendSocialMessage(sender As RemoteSplitPlayer, e As SocialMediaMessageEventArgs)

            EnterMethod2()

            Try

                'ask callback service context
                Dim context = GlobalHost.ConnectionManager.GetHubContext(Of PlayoutManager, IPlayoutManagerCallback)()
                If context Is Nothing Then
                    ExitMethod2(, "Cannot get basic SignalR Context")
                    Exit Sub
                End If

                'we know which client is subscribed, so we can call directly on it
                context.Clients.Client(sender.RemoteConnectionId).SendSocialMessageByCallback(e)

            Catch ex As Exception
                ReportError(String.Format(My.Resources.PlayoutStringResources.CallingRemoteSplitPlayer0ToSetCurrentShowInformationText, sender.RemoteConnectionId), ex, True)
            Finally
                ExitMethod2()
            End Try

        End Sub

#End Region


    End Class


End Namespace
