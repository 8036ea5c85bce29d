' Specialises the base application connection for the Myriad playout management service. Its
' status override deserialises the raw status JSON, marks the connection OK, then fetches the
' service settings and the scheduled Myriad task list over the shared HttpClient. The settings
' supply the manual-start flag. That flag gates StartMyriadTaskCommand, which posts a start
' request for a chosen task. Status, tasks and flag are exposed as notifying properties for
' binding.
Imports GaldeLio.MyriadPlayoutMonitor6.Connections.Api
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks
Imports Newtonsoft.Json
Imports System.IO
Imports System.Net.Http
Imports Prism.Commands
Imports System.Windows
Imports GaldeLio.MyriadPlayoutMonitor6.My.Resources

Namespace Connections
Public Class PlayoutServiceApplicationConnection
    Inherits ApplicationConnectionBase

    ''' <summary>
    ''' The _Settings and _HttpClient used below are not declared here and come from the base class.
    ''' </summary>
    Public Sub New(settings As ApplicationConnectionSettings)
        MyBase.New(settings)
    End Sub
    Private _EnableManualMyriadTaskStart As Boolean
    Public Property EnableManualMyriadTaskStart As Boolean
        Get
            Return _EnableManualMyriadTaskStart
        End Get
        Set(value As Boolean)
            If Not _EnableManualMyriadTaskStart.Equals(value) Then
                _EnableManualMyriadTaskStart = value
                NotifyPropertyChanged("EnableManualMyriadTaskStart")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The command has no can-execute predicate, so it always reports itself executable. The
    ''' EnableManualMyriadTaskStart check inside StartMyriadTaskAsync is what actually blocks a
    ''' start.
    ''' </summary>
    Private _StartMyriadTaskCommand As New DelegateCommand(Of MyriadTaskInfo)(AddressOf StartMyriadTaskAsync)
    Public ReadOnly Property StartMyriadTaskCommand As DelegateCommand(Of MyriadTaskInfo)
        Get
            Return _StartMyriadTaskCommand
        End Get
    End Property

    ''' <summary>
    ''' The requests run in order: settings first, then tasks. A non-success status from either
    ''' throws out of this method. Because the status is already set to OK by then, a failed
    ''' settings request leaves the old task list in place while the connection still shows OK.
    ''' </summary>
    Protected Overrides Async Function DoProcessAppStatusStringWorkAsync(baseUrl As String, appStatusString As String) As Task
        'Do the additional Playout service specific un-packing of the application status
        Dim managementServiceStatus As MyriadManagementServiceApplicationStatus = JsonConvert.DeserializeObject(Of MyriadManagementServiceApplicationStatus)(appStatusString)

        ' The same object goes into both the base's general status and the typed property, so the
        ' management-specific fields are reachable without a cast.
        ApplicationStatus = managementServiceStatus
        Me.ManagementServiceApplicationStatus = managementServiceStatus
        Summary = ""
        ConnectionStatus = ConnectionStatusEnum.OK

        'Get additional management service settings
        Dim settingsResponseMessage = Await _HttpClient.SendAsync(GetHttpRequest(HttpMethod.Get, Path.Combine(_Settings.GetApplicationBaseApiUrl(), "Application/GetSettings")))

        settingsResponseMessage.EnsureSuccessStatusCode() 'Throws exception if the status code is anything other than a Success indicator
        Dim managementServiceSettings = Await settingsResponseMessage.Content.ReadAsAsync(Of ManagementServiceSettingsInfo)()
        ' A null settings body leaves the manual-start flag at its previous value.
        If managementServiceSettings IsNot Nothing Then
            EnableManualMyriadTaskStart = managementServiceSettings.EnableManualMyriadTaskStart
        End If

        ' The base URL ends in a slash, so Path.Combine appends the path without adding a
        ' separator, giving ".../v6/api/Myriadtasks/GetScheduledMyriadTasks". If the base URL is
        ' empty, only the relative path remains.
        Dim fullUrl = Path.Combine(_Settings.GetApplicationBaseApiUrl(), $"Myriadtasks/GetScheduledMyriadTasks")
        Dim httpRequest As New HttpRequestMessage(HttpMethod.Get, fullUrl)
        AddRequestHeaders(httpRequest)
        Dim responseMessage = Await _HttpClient.SendAsync(httpRequest)
        responseMessage.EnsureSuccessStatusCode() 'Throws exception if the status code is anything other than a Success indicator
        Dim json As String = Await responseMessage.Content.ReadAsStringAsync()
        ' VB string comparison treats Nothing as empty, so this skips both an empty body and a
        ' missing one. In either case MyriadTasks keeps its previous value.
        If json > "" Then
            Try
                Dim result = JsonConvert.DeserializeObject(Of ObjectResult(Of List(Of MyriadTaskInfo)))(json)
                If result IsNot Nothing Then
                    MyriadTasks = result.Result
                End If
            Catch ex As Exception
                ' Malformed JSON clears the list instead of leaving stale tasks, unlike the
                ' empty-body case.
                MyriadTasks = Nothing
            End Try
        End If
    End Function



    Private _ManagementServiceApplicationStatus As MyriadManagementServiceApplicationStatus
    Public Property ManagementServiceApplicationStatus As MyriadManagementServiceApplicationStatus
        Get
            Return _ManagementServiceApplicationStatus
        End Get
        Set(value As MyriadManagementServiceApplicationStatus)
            If _ManagementServiceApplicationStatus Is Nothing OrElse Not _ManagementServiceApplicationStatus.Equals(value) Then
                _ManagementServiceApplicationStatus = value
                NotifyPropertyChanged("ManagementServiceApplicationStatus")
            End If
        End Set
    End Property

    Private _MyriadTasks As List(Of MyriadTaskInfo)
    Public Property MyriadTasks As List(Of MyriadTaskInfo)
        Get
            Return _MyriadTasks
        End Get
        Set(value As List(Of MyriadTaskInfo))
            ' List equality here is by reference, so every newly deserialised list counts as a
            ' change and raises PropertyChanged.
            If _MyriadTasks Is Nothing OrElse Not _MyriadTasks.Equals(value) Then
                _MyriadTasks = value
                NotifyPropertyChanged("MyriadTasks")
            End If
        End Set
    End Property
    ''' <summary>
    ''' This is an Async Sub run by the command, so nothing awaits it. The Try keeps request and
    ''' parsing failures, including a null item whose Reference is read, from escaping, and reports
    ''' them instead.
    ''' </summary>
    Private Async Sub StartMyriadTaskAsync(item As MyriadTaskInfo)
        If EnableManualMyriadTaskStart Then
            Try
                Dim fullUrl = Path.Combine(_Settings.GetApplicationBaseApiUrl(), $"Myriadtasks/StartMyriadTask?taskReference={item.Reference}")
                Dim httpRequest As New HttpRequestMessage(HttpMethod.Post, fullUrl)
                AddRequestHeaders(httpRequest)
                Dim responseMessage = Await _HttpClient.SendAsync(httpRequest)
                responseMessage.EnsureSuccessStatusCode() 'Throws exception if the status code is anything other than a Success indicator
                Dim result = Await responseMessage.Content.ReadAsAsync(Of BooleanResult)()
                ' A reply that arrives but reports failure is shown to the user. If the result
                ' itself is null, the ?. operator makes the message empty.
                If Not CommonMethods.IsSuccess(result) Then
                    Dim msg = $"{result?.FailOrExceptionMessage()}"
                    MessageBox.Show(msg, ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                End If

            Catch ex As Exception
                ___BRDebug.ReportError(DatabaseResources.AskingTheServiceToStartTheMyriadTaskErrorText, ex, False)
            End Try
        End If
    End Sub
End Class
End Namespace
