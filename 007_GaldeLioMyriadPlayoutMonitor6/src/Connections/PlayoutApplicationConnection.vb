' Turns a playout application's status JSON into the monitor's displayed state, and starts the
' remote-control program when the connection is clicked. DoProcessAppStatusStringWorkAsync
' deserializes the status and stores it twice: in the base ApplicationStatus and in the typed
' PlayoutApplicationStatus. From the first station it derives the station name, QAE mode and
' connection status. It then requests that station's current item and uses the item's title,
' subtitle and first image for the summary and the now-playing image. When the status deserializes
' to Nothing, the displayed fields are reset to an offline state instead.
Imports System.IO
Imports System.Net.Http
Imports System.Windows
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports FenroTia.Serialisation
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadRemote6.Core

Namespace Connections
Public Class PlayoutApplicationConnection
    Inherits ApplicationConnectionBase
    Public Sub New(settings As ApplicationConnectionSettings)
        MyBase.New(settings)

    End Sub

    Protected Overrides Sub ApplicationClicked()
        Dim remoteAppPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "GaldeLio", "Myriad Playout Remote v6", "MyriadPlayoutRemote6.exe")

        If CheckFileExists(remoteAppPath) Then
            ' The Mode argument depends on the application type: PlayoutDaemon connections launch
            ' with SingleStationEngine and every other type with SingleStation. The profile comes
            ' from the running application and the network name from the connection settings.
            Process.Start(remoteAppPath, $"/Profile={My.Application.ProfileName} /Connect={_Settings.NetworkName} /Mode=" & If(_Settings.ApplicationType = ApplicationTypeEnum.PlayoutDaemon, "SingleStationEngine", "SingleStation"))
        Else
            MessageBox.Show(String.Format(My.Resources.DatabaseResources.MyriadPlayoutRemoteAppCouldNotBeFoundAtValueErrorText, remoteAppPath), GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)

        End If


    End Sub
    Private _PlayoutApplicationStatus As MyriadPlayoutApplicationStatus
    Public Property PlayoutApplicationStatus As ApplicationStatusBase
        Get
            Return _PlayoutApplicationStatus
        End Get
        Set(value As ApplicationStatusBase)
            ' Change notification is raised only when the new value differs by Equals, or when the
            ' field is still Nothing.
            If _PlayoutApplicationStatus Is Nothing OrElse Not _PlayoutApplicationStatus.Equals(value) Then
                _PlayoutApplicationStatus = value
                NotifyPropertyChanged("PlayoutApplicationStatus")
            End If
        End Set
    End Property
    Protected Overrides Async Function DoProcessAppStatusStringWorkAsync(baseUrl As String, appStatusString As String) As Task
        Dim appStatus = JsonConvert.DeserializeObject(Of MyriadPlayoutApplicationStatus)(appStatusString)
        ApplicationStatus = appStatus
        PlayoutApplicationStatus = appStatus
        If appStatus IsNot Nothing Then

            ' Only the first station is used. A missing or empty Stations list marks the
            ' connection Failed, but the current-item request below still goes out with stationId
            ' 0.
            Dim station As MyriadPlayoutApplicationStatus.StationStatus = appStatus?.Stations?.FirstOrDefault
            Dim currentStationId As Integer = 0
            If station IsNot Nothing Then
                StationName = $"{station.StationName} ({EnumFunctions.EnumDescription(station.QaeCurrentMode)})"
                QaeMode = station.QaeCurrentMode
                ' A Standby QAE mode is reported as a Standby connection; any other mode counts as
                ' OK.
                If QaeMode = DbCoreShared.QaeModeEnum.Standby Then
                    ConnectionStatus = ConnectionStatusEnum.Standby
                Else
                    ConnectionStatus = ConnectionStatusEnum.OK
                End If
                currentStationId = station.StationId
            Else
                ConnectionStatus = ConnectionStatusEnum.Failed
            End If
            ' The URL is built from the settings' API base URL, not from the baseUrl argument.
            Dim url As String = Path.Combine(_Settings.GetApplicationBaseApiUrl, $"Qae/GetCurrentItem?stationId={currentStationId}")
            Dim request As New HttpRequestMessage(HttpMethod.Get, url)
            AddRequestHeaders(request)
            Dim response As Net.Http.HttpResponseMessage = Await _HttpClient.SendAsync(request)
            ' A non-success response throws here, so the summary and image keep their previous
            ' values and the exception propagates to the caller.
            response.EnsureSuccessStatusCode()
            Dim outputString As String = Await response.Content.ReadAsStringAsync()
            Select Case outputString
                ' This branch runs only for a non-empty body; an empty response leaves Summary and
                ' the image unchanged.
                Case Is > ""
                    Dim appStatusJson As JObject = JObject.Parse(outputString)
                    If appStatusJson IsNot Nothing Then

                        ' A non-blank FailMessage takes priority over Result: it becomes the
                        ' summary and the image is left as it was.
                        If (Not String.IsNullOrWhiteSpace(appStatusJson("FailMessage")?.ToString())) Then
                            Summary = CType(appStatusJson("FailMessage"), String)
                        Else
                            Dim resultObject As JObject = TryCast(appStatusJson("Result"), JObject)
                            ' A missing Result or LogItem yields Nothing through the
                            ' null-conditional chain, leaving the summary and image untouched.
                            Dim currentLogItem As LogItem = resultObject?("LogItem")?.ToObject(Of LogItem)()
                            If currentLogItem IsNot Nothing Then
                                Dim summaryText As String = currentLogItem.ItemTitle
                                ' The subtitle is added on its own line only when non-empty; for
                                ' example, title "Song" and subtitle "Artist" give "Song", CRLF,
                                ' "Artist".
                                If currentLogItem.ItemSubTitle > "" Then
                                    summaryText &= vbCrLf & currentLogItem.ItemSubTitle
                                End If
                                Summary = summaryText
                                ' Comparing with True sends a Nothing from the chain to the Else
                                ' branch, which clears the image; otherwise the first image
                                ' location is shown.
                                If currentLogItem?.MediaItem?.ImageLocations.Any = True Then
                                    NowPlayingImageLocation = currentLogItem?.MediaItem?.ImageLocations(0)?.Location
                                Else
                                    NowPlayingImageLocation = Nothing
                                End If
                            End If
                        End If
                    End If
            End Select
        Else
            'No apps were online
            StationName = ""
            ' In the offline state the QAE mode is Standby while the connection status is Failed.
            QaeMode = DbCoreShared.QaeModeEnum.Standby
            Summary = My.Resources.DatabaseResources.NoStatusInformationText
            ConnectionStatus = ConnectionStatusEnum.Failed
            NowPlayingImageLocation = Nothing
        End If

    End Function


End Class
End Namespace
