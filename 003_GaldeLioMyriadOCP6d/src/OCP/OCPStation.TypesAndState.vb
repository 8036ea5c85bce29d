' Sends a station's app push notification as an authenticated JSON PUT to the broadcast API,
' writes the outcome back onto the station, and keeps a single "app" entry in the station's recent
' items. It also declares the station's nested enums and delegates, a state holder for on-air
' items and social posting status, a tuple comparer keyed on the first element, and an exception
' that carries extra detail. The notification method reads NotificationText and Station from its
' enclosing closure. Callers learn the result from the Station status fields it sets, since it
' returns no value and catches its own exceptions.
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Net
Imports Microsoft.VisualBasic.FileIO
Imports GaldeLio.MyriadOCP6d.Formats
Imports GaldeLio.MyriadCore6.OnAir
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports System.Diagnostics
Imports Newtonsoft.Json
Imports System.IO
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadPlayoutCore6
Imports System.Threading.Tasks
Imports GaldeLio.MyriadPlayoutCore6.OnAir
Imports GaldeLio.MyriadMediaEngineCore6.OnAir

Namespace OCP

    Partial Public Class OCPStation

        Partial Friend NotInheritable Class AppNotificationClosure

            ''' <summary>
            ''' Builds the request, sends it, and sets AppNotificationStatus, IsAppNotificationOk
            ''' and the log from the response. Any exception, including a failed connection, is
            ''' caught and reported the same way. SendSucceeded is cleared only on that exception
            ''' path.
            ''' </summary>
            Friend Async Function SendAppNotificationAsync() As Task
                Dim recentItem As RecentOcpItem
                Try
                    Using request As New HttpRequestMessage()
                        Dim url As String = String.Format("{0}/api/v1/station/{1}/notifications/", BroadcastDotRadio.ApiServerBaseUrl, Station.StationId)
                        request.Method = HttpMethod.Put
                        Dim versionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly().Location)
                        request.Headers.Add("User-Agent", String.Format("GaldeLio Myriad OCP v6 (version {0})", versionInfo.FileVersion))
                        ' If _StationInfo is Nothing, the null-conditional gives Nothing and
                        ' String.Format turns it into an empty string, so the header is just
                        ' "Bearer " with no key.
                        request.Headers.Add("Authorization", String.Format("Bearer {0}", Station._StationInfo?.BRApiKey))

                        ' The body is the whole text and the title is its first line. For example,
                        ' "Now playing" + newline + "Song X" gives the title "Now playing". If
                        ' NotificationText is Nothing, the StringReader constructor throws and the
                        ' catch block reports it.
                        Dim notificationParams As New BDotRNotificationParams With {.body = NotificationText}
                        Using reader As New StringReader(NotificationText)
                            notificationParams.title = reader.ReadLine()
                        End Using

                        request.Content = New StringContent(JsonConvert.SerializeObject(notificationParams))
                        ' StringContent sets a text/plain content type with a charset by default.
                        ' Clearing the headers and re-adding them sends a bare application/json
                        ' instead.
                        request.Content.Headers.Clear()
                        request.Content.Headers.Add("Content-Type", "application/json")
                        request.RequestUri = New Uri(url)

                        ' With ResponseHeadersRead the call returns once the headers arrive. The
                        ' body is only read on the non-200 path.
                        Using response As HttpResponseMessage = Await HttpController.Instance.SendAsync(request, HttpCompletionOption.ResponseHeadersRead)
                            ' Only exactly 200 counts as success. Another success code such as 204
                            ' reaches the Else branch, but because IsSuccessStatusCode is true
                            ' there, it leaves the status fields unchanged.
                            If response.StatusCode = HttpStatusCode.OK Then
                                Station.LastAppNotificationMessage = NotificationText
                                Station.AppNotificationStatus = String.Format("({0}): {1}", Now, NotificationText)
                                Station.IsAppNotificationOk = True
                                Station.AddToLog("app: " & Station.LastAppNotificationMessage, True)
                            Else
                                Dim buffer As Char() = New Char(2047) {}
                                Dim errorText As String
                                Using streamReader As New StreamReader(Await response.Content.ReadAsStreamAsync())
                                    Await streamReader.ReadBlockAsync(buffer, 0, buffer.Length)
                                End Using
                                ' Int converts the status enum to its number, so a 401 response
                                ' gives "(401) Unauthorized".
                                errorText = String.Format("({0}) {1}", Int(response.StatusCode), response.ReasonPhrase)
                                If Not response.IsSuccessStatusCode Then
                                    Station.AppNotificationStatus = errorText
                                    Station.IsAppNotificationOk = False
                                    Station.AddToLog(String.Format(My.Resources.OCPResources.FailedToSendToAppValueText, errorText), True)
                                End If
                            End If
                        End Using
                    End Using
                Catch ex As Exception
                    Station.AppNotificationStatus = String.Format(My.Resources.OCPResources.FailedToSendToAppValueText, ex.Message)
                    Station.IsAppNotificationOk = False
                    Station.AddToLog(Station.AppNotificationStatus, True)
                    SendSucceeded = False
                End Try

                ' This runs after the Try whatever the outcome, so it finds or creates the single
                ' Social entry named "app". LastAppNotificationMessage changes only on a 200, so
                ' after a failure the entry still shows the last message that was delivered.
                recentItem = Station.Items.Where(Function(r) r.ItemType = RecentOcpItem.ItemTypeEnum.Social AndAlso r.Item = "app").FirstOrDefault()
                If recentItem Is Nothing Then
                    recentItem = New RecentOcpItem() With {.ItemType = RecentOcpItem.ItemTypeEnum.Social, .Item = "app"}
                    Station.Items.Add(recentItem)
                End If
                recentItem.Information = Station.LastAppNotificationMessage
            End Function

        End Class

        Public Enum ItemTypeEnum As Integer
            Current = 0
            [Next] = 1
            Previous = 2
            ComingSoon = 3
        End Enum

        Public Delegate Sub LogItemAddedEventHandler(sender As OCPStation, item As AppLogItemStruct, writeToFile As Boolean)

        Public Enum ServiceStatusEnum As Integer
            OutputStatusNotRunning = 0
            OutputStatusConnecting = 1
            OutputStatusConnected = 2
            OutputStatusLoggingOn = 3
            OutputStatusOK = 4
            OutputStatusError = 5
            OutputStatusSourceFileProblem = 6
            OutputStatusDestinationFileProblem = 7
            OutputStatusFTPProblem = 8
            OutputStatusENCStarting = 9
            OutputStatusENCPaused = 10
            OutputStatusENCStopping = 11
            OutputStatusENCStopped = 12
        End Enum

        Public Delegate Sub StartedEventHandler(sender As Object, e As EventArgs)

        Public Delegate Sub StoppedEventHandler(sender As Object, e As EventArgs)

        ''' <summary>
        ''' The values are bit flags, so they are combined with Or. For example, IfItemIsSong Or
        ''' IfItemIsVoice = 24. IfNoItem is zero, so it cannot be detected with And and has to be
        ''' compared directly.
        ''' </summary>
        <Flags>
        Public Enum UpdateFlagsEnum As Integer
            IfNoItem = 0
            IfItemIsAdvert = 1
            IfItemIsCart = 2
            IfItemIsJingle = 4
            IfItemIsSong = 8
            IfItemIsVoice = 16
            IfItemIsUnknown = 32
            IfItemIsNews = 64
        End Enum

    End Class

#Region "OcpStationState"
    ''' <summary>
    ''' Holds the station's presenters, show and controller, the current, previous and next log
    ''' items, and the last post and status text for each social service.
    ''' </summary>
    Public Class OcpStationState

#Region "New API"

        Public Property ApplicationUser As MyriadUser
        Public Property ShowPresenters As List(Of GaldeLio.Directory6.Contact)
        Public Property Controller As LocationInfo
        Public Property ShowInfo As NowPlaying.ShowInformation

        Public Property CurrentItem As OcpLogItem

        ''' <summary>
        ''' ConcurrentDictionary lets the previous and next item maps be read and replaced from
        ''' different threads without extra locking.
        ''' </summary>
        Public Property PreviousItems As Concurrent.ConcurrentDictionary(Of Integer, OcpLogItem)

        Public Property NextItems As Concurrent.ConcurrentDictionary(Of Integer, OcpLogItem)

        Public Property LastFacebookPost As String
        Public Property FacebookStatus As String

        Public Property LastBlueskyPost As String
        Public Property BlueskyStatus As String

        Public Property LastTwitterPost As String
        Public Property TwitterStatus As String

#End Region

    End Class

#End Region

End Namespace

#Region "PropertyTagComparer class"
    ''' <summary>
    ''' Treats two tuples as equal when their first strings match, ignoring Item2. So ("title","A")
    ''' and ("title","B") count as duplicates, and Distinct keeps the first one. A Nothing tuple
    ''' makes either method throw.
    ''' </summary>
    Public Class PropertyTagComparer
        Implements System.Collections.Generic.IEqualityComparer(Of System.Tuple(Of String, String))
        Public Function Equals1(x As System.Tuple(Of String, String), y As System.Tuple(Of String, String)) As Boolean Implements System.Collections.Generic.IEqualityComparer(Of System.Tuple(Of String, String)).Equals
            Return x.Item1 = y.Item1
        End Function

        Public Function GetHashCode1(obj As System.Tuple(Of String, String)) As Integer Implements System.Collections.Generic.IEqualityComparer(Of System.Tuple(Of String, String)).GetHashCode
            ' Nothing is hashed as an empty string. This matches Equals, where the VB = operator
            ' treats Nothing and "" as equal, so both land in the same bucket.
            Return If(obj.Item1, "").GetHashCode
        End Function
    End Class
#End Region

#Region "OCPException class"
    Public Class OCPException
        Inherits Exception

        Public ReadOnly Property LongMessage As String

        Public ReadOnly Property Body As String

        ''' <summary>
        ''' The numeric code goes into HResult, and the long message and body are kept alongside the
        ''' short message that is passed to the base Exception.
        ''' </summary>
        Public Sub New(message As String, longmessage As String, body As String, code As Integer)
            MyBase.New(message)
            HResult = code
            Me.LongMessage = longmessage
            Me.Body = body
        End Sub

    End Class
#End Region
