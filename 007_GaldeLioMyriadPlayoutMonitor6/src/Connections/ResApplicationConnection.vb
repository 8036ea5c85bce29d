' Tracks a RES application's status, its session list and its cloud site name, and opens that site
' in the browser when the connection is clicked. DoProcessAppStatusStringWorkAsync deserializes
' the status into both status properties. When a status is present it marks the connection OK and
' loads the sessions; otherwise it resets the displayed fields to an offline state. Afterwards, as
' long as no site name is known, it asks the application for one on every call. Once stored, the
' name becomes the station name and the target of ApplicationClicked.
Imports System.IO
Imports System.Net.Http
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports FenroTia.Serialisation
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadRemote6.Core

Namespace Connections
Public Class ResApplicationConnection
    Inherits ApplicationConnectionBase
    Public Sub New(settings As ApplicationConnectionSettings)
        MyBase.New(settings)
    End Sub

    Protected Overrides Sub ApplicationClicked()
        ' Nothing can be opened until the site name has been fetched.
        If String.IsNullOrWhiteSpace(MyriadAnywhereCloudSiteName) Then Return
        Process.Start($"https://{MyriadAnywhereCloudSiteName}.myriadanywhere.com")
    End Sub

    Private _ResApplicationStatus As MyriadResApplicationStatus
    Public Property ResApplicationStatus As ApplicationStatusBase
        Get
            Return _ResApplicationStatus
        End Get
        Set(value As ApplicationStatusBase)
            If _ResApplicationStatus Is Nothing OrElse Not _ResApplicationStatus.Equals(value) Then
                _ResApplicationStatus = value
                NotifyPropertyChanged("ResApplicationStatus")
            End If
        End Set
    End Property

    Private _MyriadAnywhereCloudSiteName As String
    Public Property MyriadAnywhereCloudSiteName As String
        Get
            Return _MyriadAnywhereCloudSiteName
        End Get
        Set(value As String)
            ' String.Equals is ordinal and case-sensitive, so a change in case alone still raises
            ' notification.
            If _MyriadAnywhereCloudSiteName Is Nothing OrElse Not _MyriadAnywhereCloudSiteName.Equals(value) Then
                _MyriadAnywhereCloudSiteName = value
                NotifyPropertyChanged("MyriadAnywhereCloudSiteName")
            End If
        End Set
    End Property

    Private _Sessions As List(Of SessionInformation)
    Public Property Sessions As List(Of SessionInformation)
        Get
            Return _Sessions
        End Get
        Set(value As List(Of SessionInformation))
            ' List Equals compares references, so each newly deserialized list raises notification
            ' even when its contents are unchanged.
            If _Sessions Is Nothing OrElse Not _Sessions.Equals(value) Then
                _Sessions = value
                NotifyPropertyChanged("Sessions")
            End If
        End Set
    End Property

    Protected Overrides Async Function DoProcessAppStatusStringWorkAsync(baseUrl As String, appStatusString As String) As Task
        Dim appStatus = JsonConvert.DeserializeObject(Of MyriadResApplicationStatus)(appStatusString)
        ApplicationStatus = appStatus
        ResApplicationStatus = appStatus
        If appStatus IsNot Nothing Then
            ' Any status that deserializes counts as OK; unlike a playout connection, no station
            ' or mode is derived here.
            Summary = ""
            ConnectionStatus = ConnectionStatusEnum.OK
            Dim response As Net.Http.HttpResponseMessage = Await _HttpClient.SendAsync(GetHttpRequest(HttpMethod.Get, Path.Combine(baseUrl, "Session/GetSessions")))
            If response.IsSuccessStatusCode Then
                Try
                    ' A failure reading or parsing the body is swallowed, and a non-success
                    ' response skips this step; either way the previous Sessions list stays.
                    Dim sessionList As List(Of SessionInformation) = Await response.Content.ReadAsAsync(Of List(Of SessionInformation))
                    Me.Sessions = sessionList
                Catch
                End Try
            End If

        Else
            'No apps were online
            StationName = ""
            ' The offline reset does not touch NowPlayingImageLocation.
            QaeMode = DbCoreShared.QaeModeEnum.Standby
            Summary = My.Resources.DatabaseResources.NoStatusInformationText
            ConnectionStatus = ConnectionStatusEnum.Failed
        End If
        ' This lookup also runs when the status was Nothing, and it repeats on every call until a
        ' non-empty name has been stored.
        If String.IsNullOrWhiteSpace(MyriadAnywhereCloudSiteName) Then
            Dim url As String = Path.Combine(baseUrl, $"Application/GetAnywhereSiteName")
            Dim request As New HttpRequestMessage(HttpMethod.Get, url)
            AddRequestHeaders(request)
            Dim response As Net.Http.HttpResponseMessage = Await _HttpClient.SendAsync(request)
            If response.IsSuccessStatusCode Then
                Try
                    Dim outputString As String = Await response.Content.ReadAsStringAsync()
                    Dim siteNameResult As StringResult = JsonConvert.DeserializeObject(Of Common6.StringResult)(outputString)
                    ' A Nothing or empty result is ignored, so the lookup is retried on the next
                    ' call.
                    If siteNameResult?.Result > "" Then
                        MyriadAnywhereCloudSiteName = siteNameResult.Result
                        ' This overwrites the empty StationName set by the offline branch above.
                        StationName = $"{MyriadAnywhereCloudSiteName}.myriadanywhere.com"
                    End If
                Catch ex As Exception
                End Try
            End If
        End If

    End Function


End Class
End Namespace
