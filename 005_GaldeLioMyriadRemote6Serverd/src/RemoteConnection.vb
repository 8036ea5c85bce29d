Imports System.Data.SqlClient
Imports System.Net
Imports System.ComponentModel
Imports System.Threading
Imports System.Web.Http
Imports System.Web.Http.Dependencies
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Hubs
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCore6.Connections.Responses
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Messaging
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Enums
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core

''' <summary>Extends the MyriadRemote Server's RemoteConnection, which is passed into EditEngine functions, to provide additional information linking it to the SignalR Connection with state to Main App</summary>
Public Class RemoteConnection
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Metrics sink for this connection; ShutdownConnectionAsync records a single ConnectionClosed
    ''' event through it, with the session duration, client details, playout remote usage and file
    ''' transfer counts as properties.
    ''' </summary>
    Private ReadOnly _Metrics As New ObjectWatcher(Me)


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Every setter in the class calls this only after its backing field has changed. Read-only
    ''' derived properties such as ConnectionTypeSummary, RemoteLocation, ConnectDateTimeLocal and
    ''' LastPingedDateTimeLocal have no setter of their own, so the setters of the values they read
    ''' raise their names as well, which lets bound views refresh them.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>Friend mechanism to return IPA to the Disconnect client state </summary>
    ''' <remarks>The IPA "Core" library doesn't have access to the objects like RemoteEditServerInstance, so it can't actually force a full disconnect of this server (and the SignalR connection). This acts like a person disconnecting themselves. If they're the last such remote connection them it will shut down all other stuff too.</remarks>
    Friend Sub DisconnectUser()
        ' The null-conditional on ServiceInstance makes this a no-op when no ServiceInstance has
        ' been assigned, so it can be called on a connection that was never fully attached.
        Me?.ServiceInstance?.Disconnect()
    End Sub

    ''' <summary>
    ''' Disposes the Transfer object of each entry but leaves the entries in FileTransfers; entries
    ''' whose Transfer is Nothing are skipped. Unlike RemoveFileTransferAsync, this runs on the
    ''' caller's thread and does not go through the engine dispatcher.
    ''' </summary>
    Public Sub Close()
        For Each thisTransfer In FileTransfers
            thisTransfer.Transfer?.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' SessionId and Username are assigned through their setters, so their change notifications
    ''' fire here, before any listener can be attached. FileTransfers is created here so that Close,
    ''' ShutdownConnectionAsync and the transfer methods can enumerate or add to it without first
    ''' checking it for Nothing.
    ''' </summary>
    Public Sub New(newSessionId As String, newUsername As String)
        SessionId = newSessionId
        Username = newUsername
        FileTransfers = New ObjectModel.ObservableCollection(Of RemoteFileTransferState)
    End Sub

#Region "Class Properties"

    ''' <summary>
    ''' DisconnectUser goes through this instance; it may stay Nothing, which DisconnectUser
    ''' tolerates.
    ''' </summary>
    Public Property ServiceInstance As RemoteEditServerInstance

    ''' <summary>
    ''' Set by ShutdownConnectionAsync on its first run so the ConnectionClosed metrics and the
    ''' cancellation of a pending attribute reload happen once; the rest of that shutdown still runs
    ''' on every call.
    ''' </summary>
    Friend Disconnecting As Boolean

    Private _MyriadUser As MyriadUser
    Public Property MyriadUser As MyriadUser
        Get
            Return _MyriadUser
        End Get
        Set(value As MyriadUser)
            ' When the current user is Nothing, any assignment counts as a change, including
            ' assigning Nothing again, so PropertyChanged is raised; otherwise the user type's
            ' Equals decides whether anything happens.
            If MyriadUser Is Nothing OrElse Not MyriadUser.Equals(value) Then
                _MyriadUser = value
                NotifyPropertyChanged("MyriadUser")
            End If
        End Set
    End Property

    Private _RemotePreferences As RemotePreferences
    Public Property RemotePreferences As RemotePreferences
        Get
            Return _RemotePreferences
        End Get
        Set(value As RemotePreferences)
            ' Same change rule as MyriadUser: a Nothing current value always leads to an
            ' assignment and a notification.
            If RemotePreferences Is Nothing OrElse Not RemotePreferences.Equals(value) Then
                _RemotePreferences = value
                NotifyPropertyChanged("RemotePreferences")
            End If
        End Set
    End Property

    ''' <summary>
    ''' NotAuthenticated is 0, which is also the starting value of AuthenticationMethod below, so a
    ''' new connection counts as unauthenticated until authentication code sets another member.
    ''' </summary>
    Public Enum AuthenticationMethodEnum
        NotAuthenticated = 0

        ''' <summary>(Sends username and password in plaintext(ish - protected by ssl if we get that working)</summary>
        Basic = 1

        ''' <summary>Two Factor Authentication by OTP One Time Password Passcode</summary>
        OTP = 2

        ''' <summary>Authentication to an external or "cloud" system (only supported method currently, and implemented via MyriadCloudCore</summary>
        BDotR = 3
    End Enum

    ''' <summary>
    ''' Stays NotAuthenticated until authentication succeeds and assigns a method; nothing in this
    ''' class resets it.
    ''' </summary>
    Private _AuthenticationMethod As AuthenticationMethodEnum = AuthenticationMethodEnum.NotAuthenticated
    Public Property AuthenticationMethod As AuthenticationMethodEnum
        Get
            Return _AuthenticationMethod
        End Get
        Set
            ' Enum Equals compares the underlying values, so assigning the method that is already
            ' set raises no event.
            If Not _AuthenticationMethod.Equals(Value) Then
                _AuthenticationMethod = Value
                NotifyPropertyChanged("AuthenticationMethod")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty string rather than Nothing; the constructor immediately overwrites it
    ''' with the name it is given.
    ''' </summary>
    Private _Username As String = ""
    ''' <summary>For back compatibility we don't use LoginName here, but it does have to be globally unique (Use Directory6.Settings.NormaliseLoginName)</summary>
    Public Property Username As String
        Get
            Return _Username
        End Get
        Set(value As String)
            ' String.Equals is ordinal and case-sensitive, so a change of case alone, such as Bob
            ' to bob, counts as a change and raises PropertyChanged.
            If _Username Is Nothing OrElse Not _Username.Equals(value) Then
                _Username = value
                NotifyPropertyChanged("Username")
            End If
        End Set
    End Property

    Friend UserReconnectKey As String
    ''' <summary>
    ''' True for server-to-server accounts: AddToLog returns early for them and InitialiseInstance
    ''' skips creating per-user log files, so such sessions leave no per-connection log entries.
    ''' </summary>
    Friend IsGaldeLioSystemAccount As Boolean

    ''' <summary>
    ''' Synchronous variant that writes Progress on the calling thread, unlike
    ''' SetTransferProgressAsync, which routes the write through the engine dispatcher; a Nothing
    ''' state is ignored.
    ''' </summary>
    Public Sub SetTransferProgress(transferState As RemoteFileTransferState, progressPercent As Integer)
        If transferState IsNot Nothing Then transferState.Progress = progressPercent
    End Sub

    ''' <summary>
    ''' The add is routed through RemoteEditEngine.Current.Dispatcher, so every change to the
    ''' observable FileTransfers collection goes through the same dispatcher; the returned task
    ''' completes once the add has run there. A Nothing state is ignored and the task completes at
    ''' once.
    ''' </summary>
    Public Async Function AddFileTransferAsync(transferState As RemoteFileTransferState) As Task
        If transferState IsNot Nothing Then
            Await RemoteEditEngine.Current.Dispatcher.InvokeAsync(Sub() FileTransfers.Add(transferState))
        End If
    End Function

    ''' <summary>
    ''' Removal and disposal run together in one dispatcher call, with disposal after the removal,
    ''' so a collection-changed listener still sees the entry undisposed at the moment it leaves the
    ''' list. If the entry is not in the collection, Remove returns False but its Transfer is still
    ''' disposed.
    ''' </summary>
    Public Async Function RemoveFileTransferAsync(transferState As RemoteFileTransferState) As Task
        If transferState IsNot Nothing Then
            Await RemoteEditEngine.Current.Dispatcher.InvokeAsync(Sub()
                                                                      FileTransfers.Remove(transferState)
                                                                      transferState.Transfer?.Dispose()
                                                                  End Sub)
        End If
    End Function

    ''' <summary>
    ''' Dispatcher-routed counterpart of SetTransferProgress; the value is applied as given, with no
    ''' range check on the percentage.
    ''' </summary>
    Public Async Function SetTransferProgressAsync(transferState As RemoteFileTransferState, progressPercent As Integer) As Task
        If transferState IsNot Nothing Then
            Await RemoteEditEngine.Current.Dispatcher.InvokeAsync(Sub() transferState.Progress = progressPercent)
        End If
    End Function

    ''' <summary>
    ''' Status changes go through the same dispatcher as the add and remove calls, so they are
    ''' applied in order with them when awaited one after another.
    ''' </summary>
    Public Async Function SetTransferStatusAsync(transferState As RemoteFileTransferState, status As RemoteFileTransferState.StatusEnum) As Task
        If transferState IsNot Nothing Then
            Await RemoteEditEngine.Current.Dispatcher.InvokeAsync(Sub() transferState.Status = status)
        End If
    End Function

    Private _FileTransfers As ObjectModel.ObservableCollection(Of RemoteFileTransferState)

    Public Property FileTransfers As ObjectModel.ObservableCollection(Of RemoteFileTransferState)
        Get
            Return _FileTransfers
        End Get
        Set(value As ObjectModel.ObservableCollection(Of RemoteFileTransferState))
            ' Replacing the collection raises PropertyChanged so bindings move to the new
            ' instance; the transfers held by the outgoing collection are not disposed here.
            If _FileTransfers Is Nothing OrElse Not _FileTransfers.Equals(value) Then
                _FileTransfers = value
                NotifyPropertyChanged("FileTransfers")
            End If
        End Set
    End Property

    Private _DirectoryDatabase As DirectoryDatabase
    ''' <summary>Assign the Directory database from our owning RES Settings when creating this Connection (since there is no other way to grab it right now) </summary>
    Public Property DirectoryDatabase As DirectoryDatabase
        Get
            Return _DirectoryDatabase
        End Get
        Set(value As DirectoryDatabase)
            ' _MyriadDatabase_LogActionEvent sends its log items to this database, and
            ' InitialiseFavouritesAsync refuses to run while it is Nothing.
            If _DirectoryDatabase Is Nothing OrElse Not _DirectoryDatabase.Equals(value) Then
                _DirectoryDatabase = value
                NotifyPropertyChanged("DirectoryDatabase")
            End If
        End Set
    End Property

    Friend ProposedMFAKey As String = Nothing

    Private _ConnectionType As SessionInformation.ConnectionTypeEnum
    ''' <summary>How this connection will be used on the Remote Editing Server Side (Direct is standard Remote Editing, Relay is only for our The Server SignalR connections to a Cloud RES Server</summary>
    Public Property ConnectionType As SessionInformation.ConnectionTypeEnum
        Get
            Return _ConnectionType
        End Get
        Set(value As SessionInformation.ConnectionTypeEnum)
            ' Relay is the only value the notification and playout handlers in this class act on;
            ' for any other connection type they send nothing to the hub client.
            If Not _ConnectionType.Equals(value) Then
                _ConnectionType = value
                NotifyPropertyChanged("ConnectionType")
                NotifyPropertyChanged("ConnectionTypeSummary")
            End If
        End Set
    End Property

    Private _ClientApplicationType As ClientApplicationTypeEnum
    ''' <summary>Which of our applications the connected client is using (MyriadRES version 414 - is the Spotlight media manager, etc), if supported. Otherwise this will be MyriadRES (the original VB6 application). Unless overridden by the ClientAppType parameter, which is preferred.</summary>
    Public Property ClientApplicationType As ClientApplicationTypeEnum
        Get
            Return _ClientApplicationType
        End Get
        Set(value As ClientApplicationTypeEnum)
            ' Read by LogClientApplicationActionsAsSystemEvent and IsReplicationClient; changing
            ' it changes how later database actions are flagged in the directory event log.
            If Not _ClientApplicationType.Equals(value) Then
                _ClientApplicationType = value
                NotifyPropertyChanged("ClientApplicationType")
            End If
        End Set
    End Property

    ''' <summary>For Replication Clients, and MyriadNews queries make log change not applicable to engine log and generate meaningless 'xx log item changed' logs to MyriadRES database and flag the activity as a system event not "real user" entry</summary>
    Public Function LogClientApplicationActionsAsSystemEvent() As Boolean
        ' Only the schedule and news replication types return True. Reserved_Directory counts as a
        ' replication client in IsReplicationClient, yet it is matched separately here so that its
        ' actions are still logged as ordinary user events; any other type also gives False. The
        ' result becomes IsSystemEvent on each log item in _MyriadDatabase_LogActionEvent.
        Select Case ClientApplicationType
            Case ClientApplicationTypeEnum.Reserved_Directory
                Return False

            Case ClientApplicationTypeEnum.Reserved_Schedule_Replication, ClientApplicationTypeEnum.Reserved_News_Replication
                Return True

            Case Else
                Return False
        End Select
    End Function

    Public Function IsReplicationClient() As Boolean
        ' Three reserved types count as replication clients. Reserved_Directory, for example,
        ' gives True here but False from LogClientApplicationActionsAsSystemEvent, so the two
        ' checks must not be treated as the same test.
        Select Case ClientApplicationType
            Case ClientApplicationTypeEnum.Reserved_Schedule_Replication, ClientApplicationTypeEnum.Reserved_Directory, ClientApplicationTypeEnum.Reserved_News_Replication
                Return True

            Case Else
                Return False
        End Select
    End Function

    Private _ClientSoftware As String = ""
    Public Property ClientSoftware As String
        Get
            Return _ClientSoftware
        End Get
        Set(value As String)
            ' A change to the software name also changes ConnectionTypeSummary, so both names are
            ' raised, and ClientSoftwareType is then derived from the new value.
            If _ClientSoftware Is Nothing OrElse Not _ClientSoftware.Equals(value) Then
                _ClientSoftware = value
                NotifyPropertyChanged("ClientSoftware")
                NotifyPropertyChanged("ConnectionTypeSummary")

                'And now, set the ClientSoftwareType based on the client software name
                If value > "" Then
                    ' The longer prefix is tested before the shorter prefix it begins with; in the
                    ' other order, any value with the longer prefix would match the shorter branch
                    ' first and never reach the cloud type. All three tests ignore case.
                    If value.StartsWith("MyriadAnywhereCloud", StringComparison.InvariantCultureIgnoreCase) Then
                        Me.ClientSoftwareType = ClientSoftwareTypeEnum.MyriadAnywhereCloud

                    ElseIf value.StartsWith("MyriadAnywhere", StringComparison.InvariantCultureIgnoreCase) Then
                        Me.ClientSoftwareType = ClientSoftwareTypeEnum.MyriadAnywhere

                    ElseIf value.StartsWith("MyriadPlayoutRemote", StringComparison.InvariantCultureIgnoreCase) Then
                        Me.ClientSoftwareType = ClientSoftwareTypeEnum.MyriadPlayoutRemote

                    Else
                        Me.ClientSoftwareType = ClientSoftwareTypeEnum.Unknown
                    End If

                Else
                    Me.ClientSoftwareType = ClientSoftwareTypeEnum.Unknown
                End If
            End If
        End Set
    End Property

    Private _IsViaMyriadAnywhere As Boolean
    ''' <summary>Set to indicate that this connection is to the RES DLL via a connection through MyriadAnywhere (a software update check will probably happen)</summary>
    Public Property IsViaMyriadAnywhere As Boolean
        Get
            Return _IsViaMyriadAnywhere
        End Get
        Set(value As Boolean)
            If Not _IsViaMyriadAnywhere.Equals(value) Then
                _IsViaMyriadAnywhere = value
                NotifyPropertyChanged("IsViaMyriadAnywhere")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts at Unknown, the same value the ClientSoftware setter assigns for an empty or
    ''' unrecognised name.
    ''' </summary>
    Private _ClientSoftwareType As ClientSoftwareTypeEnum = ClientSoftwareTypeEnum.Unknown
    ''' <summary>Can be inferred from ClientSoftware text and not passed through the client application, but calculated and enforced by the Server via the ClientSoftware property (above)</summary>
    Public Property ClientSoftwareType As ClientSoftwareTypeEnum
        Get
            Return _ClientSoftwareType
        End Get
        Set(value As ClientSoftwareTypeEnum)
            ' Normally assigned only as a side effect of setting ClientSoftware, so setting it
            ' directly is overwritten the next time ClientSoftware changes.
            If Not _ClientSoftwareType.Equals(value) Then
                _ClientSoftwareType = value
                NotifyPropertyChanged("ClientSoftwareType")
            End If
        End Set
    End Property

    Private _ClientSoftwareVersionString As String = ""
    ''' <summary>The version string that arrived from a ConnectionRequest, which is broken into the Version object and passed back to the client app (this should always be the string, not the version object</summary>
    Public Property ClientSoftwareVersionString As String
        Get
            Return _ClientSoftwareVersionString
        End Get
        Set(value As String)
            ' Compared ordinally; when it changes, ClientSoftwareVersion is derived from it before
            ' the notifications are raised, so a listener sees both values already updated.
            If _ClientSoftwareVersionString Is Nothing OrElse Not _ClientSoftwareVersionString.Equals(value) Then
                _ClientSoftwareVersionString = value

                ' A value such as 5.26.1 parses and is stored as a Version. A value that fails
                ' TryParse, such as 5.x, or an empty string leaves ClientSoftwareVersion, and with
                ' it the capability flags, at whatever it held before.
                If _ClientSoftwareVersionString > "" Then
                    'Also set the ClientSoftwareVersion as a Version object if parsing works out
                    Dim newVersion As New Version
                    If Version.TryParse(_ClientSoftwareVersionString, newVersion) Then
                        ClientSoftwareVersion = newVersion
                    End If
                End If

                NotifyPropertyChanged("ClientSoftwareVersionString")
                NotifyPropertyChanged("ConnectionTypeSummary")
            End If
        End Set
    End Property

    Private _ClientSoftwareVersion As Version
    ''' <summary>Will be calculated from the ClientSoftwareVersionString but passed to the RES client application in a RemoteConnection object</summary>
    Public Property ClientSoftwareVersion As Version
        Get
            Return _ClientSoftwareVersion
        End Get
        Private Set(value As Version)
            ' Private setter: only the version-string setter assigns it, and only after a
            ' successful parse.
            If _ClientSoftwareVersion Is Nothing OrElse Not _ClientSoftwareVersion.Equals(value) Then
                _ClientSoftwareVersion = value
                ' Version comparison goes component by component. 5.25 and 5.30.2 pass the 5.25
                ' test while 5.9 does not, since its minor part 9 is below 25. A 5.25.x client
                ' therefore gets multiple attributes but not time stretching, and 5.26 or later
                ' gets both.
                ClientSupportsMultipleAttributes = (_ClientSoftwareVersion IsNot Nothing AndAlso _ClientSoftwareVersion >= New Version(5, 25))
                ClientSupportsTimeStretching = (_ClientSoftwareVersion IsNot Nothing AndAlso _ClientSoftwareVersion >= New Version(5, 26))

                NotifyPropertyChanged("ClientSoftwareVersion")
                NotifyPropertyChanged("ConnectionTypeSummary")
            End If
        End Set
    End Property

    Private _ClientUserAgent As String
    ''' <summary>The unique UserAgent request string that can be extracted from SignalR connections to WebAPI</summary>
    Public Property ClientUserAgent As String
        Get
            Return _ClientUserAgent
        End Get
        Set(value As String)
            ' The user agent appears in ConnectionTypeSummary, so that name is raised as well.
            If _ClientUserAgent Is Nothing OrElse Not _ClientUserAgent.Equals(value) Then
                _ClientUserAgent = value
                NotifyPropertyChanged("ClientUserAgent")
                NotifyPropertyChanged("ConnectionTypeSummary")
            End If
        End Set
    End Property

    Private _ClientSupportsMultipleAttributes As Boolean
    Public Property ClientSupportsMultipleAttributes As Boolean
        Get
            Return _ClientSupportsMultipleAttributes
        End Get
        Set(value As Boolean)
            ' Assigned from the client version in the ClientSoftwareVersion setter; a direct
            ' assignment is overwritten whenever that version changes.
            If Not _ClientSupportsMultipleAttributes.Equals(value) Then
                _ClientSupportsMultipleAttributes = value
                NotifyPropertyChanged("ClientSupportsMultipleAttributes")
            End If
        End Set
    End Property

    Private _ClientSupportsTimeStretching As Boolean
    Public Property ClientSupportsTimeStretching As Boolean
        Get
            Return _ClientSupportsTimeStretching
        End Get
        Set(value As Boolean)
            ' Derived in the same way from a 5.26 threshold.
            If Not _ClientSupportsTimeStretching.Equals(value) Then
                _ClientSupportsTimeStretching = value
                NotifyPropertyChanged("ClientSupportsTimeStretching")
            End If
        End Set
    End Property

    ''' <summary>Can be used for log admin to describe the connection in a short message </summary>
    Public ReadOnly Property ConnectionTypeSummary As String
        Get
            Return $"{RemoteLocationNotes} {ClientSoftware} v{ClientSoftwareVersion}" + If(ClientUserAgent > "", " (" + ClientUserAgent + ")", "")
        End Get
    End Property

    Private _ConnectDateTimeUtc As Date
    Public Property ConnectDateTimeUtc As Date
        Get
            Return _ConnectDateTimeUtc
        End Get
        Set
            ' Also read by ShutdownConnectionAsync to work out the session duration reported in
            ' the closing metrics.
            If Not _ConnectDateTimeUtc.Equals(Value) Then
                _ConnectDateTimeUtc = Value
                NotifyPropertyChanged("ConnectDateTimeUtc")
                NotifyPropertyChanged("ConnectDateTimeLocal")
            End If
        End Set
    End Property
    ''' <summary>For remote clients </summary>
    ''' <remarks>Calculated</remarks>
    Public ReadOnly Property ConnectDateTimeLocal As String
        Get
            ' ToString uses the current culture's format, so the text shown to remote clients
            ' follows the server's culture settings.
            Return _ConnectDateTimeUtc.ToLocalTime.ToString
        End Get
    End Property

    ''' <summary>
    ''' Each call stamps the current UTC time; the setter then also raises LastPingedDateTimeLocal,
    ''' which reads the same field.
    ''' </summary>
    Friend Sub UpdateMessageReceivedDate()
        Me.LastMessageReceivedDateTimeUtc = Date.UtcNow
    End Sub

    Private _LastMessageReceivedDateTimeUtc As Date
    Public Property LastMessageReceivedDateTimeUtc As Date
        Get
            Return _LastMessageReceivedDateTimeUtc
        End Get
        Set
            ' Also raises LastPingedDateTimeLocal, the local-time text derived from this value.
            If Not _LastMessageReceivedDateTimeUtc.Equals(Value) Then
                _LastMessageReceivedDateTimeUtc = Value
                NotifyPropertyChanged("LastMessageReceivedDateTimeUtc")
                NotifyPropertyChanged("LastPingedDateTimeLocal")
            End If
        End Set
    End Property
    ''' <summary>For remote clients </summary>
    ''' <remarks>Calculated</remarks>
    Public ReadOnly Property LastPingedDateTimeLocal As String
        Get
            ' Same local conversion and culture-dependent formatting as ConnectDateTimeLocal.
            Return _LastMessageReceivedDateTimeUtc.ToLocalTime.ToString
        End Get
    End Property

    Private _LastPokedDateTimeUtc As Date
    ''' <summary>For remote clients </summary>
    Public Property LastPokedDateTimeUtc As Date
        Get
            Return _LastPokedDateTimeUtc
        End Get
        Set
            If Not _LastPokedDateTimeUtc.Equals(Value) Then
                _LastPokedDateTimeUtc = Value
                NotifyPropertyChanged("LastPokedDateTimeUtc")
            End If
        End Set
    End Property

    Private _LastSuccessfulImportMediaId As Integer
    Public Property LastSuccessfulImportMediaId As Integer
        Get
            Return _LastSuccessfulImportMediaId
        End Get
        Set
            ' Plain change-notifying field; nothing else in this class reads it except
            ' GetSessionInformation.
            If Not _LastSuccessfulImportMediaId.Equals(Value) Then
                _LastSuccessfulImportMediaId = Value
                NotifyPropertyChanged("LastSuccessfulImportMediaId")
            End If
        End Set
    End Property

    Private _HasLastSuccessfulImportDate As Boolean

    Public Property HasLastSuccessfulImportDate As Boolean
        Get
            Return _HasLastSuccessfulImportDate
        End Get
        Set
            ' Becomes True the first time LastSuccessfulImportDateUtc changes and nothing in this
            ' class sets it back to False.
            If Not _HasLastSuccessfulImportDate.Equals(Value) Then
                _HasLastSuccessfulImportDate = Value
                NotifyPropertyChanged("HasLastSuccessfulImportDate")
            End If
        End Set
    End Property

    Private _LastSuccessfulImportDateUtc As Date
    Public Property LastSuccessfulImportDateUtc As Date
        Get
            Return _LastSuccessfulImportDateUtc
        End Get
        Set
            ' Assigning the date already stored neither raises events nor sets the flag, so
            ' assigning the default Date to a new connection leaves HasLastSuccessfulImportDate
            ' False.
            If Not _LastSuccessfulImportDateUtc.Equals(Value) Then
                _LastSuccessfulImportDateUtc = Value
                NotifyPropertyChanged("LastSuccessfulImportDateUtc")
                NotifyPropertyChanged("LastSuccessfulImportDateLocal")

                HasLastSuccessfulImportDate = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' Unlike the other local-time properties this returns a Date rather than formatted text, so
    ''' formatting is left to the caller.
    ''' </summary>
    Public ReadOnly Property LastSuccessfulImportDateLocal As Date
        Get
            Return LastSuccessfulImportDateUtc.ToLocalTime
        End Get
    End Property

    Private _SessionId As String = ""
    ''' <summary>UID Associated to the underlying hub session</summary>
    Public Property SessionId As String
        Get
            Return _SessionId
        End Get
        Set(value As String)
            ' Set once by the constructor; the value also names the per-session staging directory
            ' and addresses the hub client in the relay handlers.
            If _SessionId Is Nothing OrElse Not _SessionId.Equals(value) Then
                _SessionId = value
                NotifyPropertyChanged("SessionId")
            End If
        End Set
    End Property
    ''' <summary>Last 6 characters of the SessionId, for log TraceIdentifier purposes</summary>
    Friend Function GetShortSessionId() As String
        ' For an ID of abc123def456 (12 characters) Min(6, 12) is 6, so Substring(6) returns
        ' def456; for abc (3 characters) Substring(0) returns all of it. A Nothing, empty or
        ' whitespace-only ID gives an empty string.
        If String.IsNullOrWhiteSpace(SessionId) Then
            Return ""
        Else
            Return SessionId.Substring(SessionId.Length - Math.Min(6, SessionId.Length))
        End If
    End Function

    Private _StationName As String
    Public Property StationName As String
        Get
            Return _StationName
        End Get
        Set(value As String)
            If _StationName Is Nothing OrElse Not _StationName.Equals(value) Then
                _StationName = value
                NotifyPropertyChanged("StationName")
            End If
        End Set
    End Property

    Private _RemoteEndpoint As IPEndPoint
    Public Property RemoteEndpoint As IPEndPoint
        Get
            Return _RemoteEndpoint
        End Get
        Set(value As IPEndPoint)
            ' The endpoint drives RemoteLocation, so that derived name is raised too.
            If _RemoteEndpoint Is Nothing OrElse Not _RemoteEndpoint.Equals(value) Then
                _RemoteEndpoint = value
                NotifyPropertyChanged("RemoteEndpoint")
                NotifyPropertyChanged("RemoteLocation")
            End If
        End Set
    End Property

    Private _RemoteLocationNotes As String
    ''' <summary>Will be set by the ClientApplicationType Enum value, if supported, or by the ClientSoftware parameter otherwise.</summary>
    Public Property RemoteLocationNotes As String
        Get
            ' Falls back to RemoteLocation only when no notes were set; an empty string is kept as
            ' it is, so assigning an empty string hides the location from ConnectionTypeSummary.
            Return If(_RemoteLocationNotes Is Nothing, RemoteLocation, _RemoteLocationNotes)
        End Get
        Set(value As String)
            ' The comparison uses the backing field, not the getter, so the first assignment
            ' always counts as a change even when it equals the RemoteLocation fallback.
            If _RemoteLocationNotes Is Nothing OrElse Not _RemoteLocationNotes.Equals(value) Then
                _RemoteLocationNotes = value
                NotifyPropertyChanged("RemoteLocationNotes")
                NotifyPropertyChanged("ConnectionTypeSummary")
            End If
        End Set
    End Property

    ''' <summary>For remote clients </summary>
    ''' <remarks>Calculated</remarks>
    Public ReadOnly Property RemoteLocation As String
        Get
            If RemoteEndpoint Is Nothing Then Return ""
            Return If(RemoteEndpoint.Address.IsIPv4MappedToIPv6, RemoteEndpoint.Address.MapToIPv4, RemoteEndpoint.Address).ToString + If(RemoteEndpoint.Port > 0, ":" & RemoteEndpoint.Port, "")
        End Get
    End Property

    ''' <summary>Server sends this as a reply to RequestConnection to indicate session information to client </summary>
    Public Function GetSessionInformation() As SessionInformation
        ' Builds a snapshot copied at call time, so later changes on this connection are not
        ' reflected in a SessionInformation already sent. Null-conditional reads leave the user's
        ' full name, the database names and the playout connection status empty when those objects
        ' are missing.
        Dim sessionInfo As New SessionInformation

        With sessionInfo
            .SessionId = SessionId
            .RemoteLocation = RemoteLocation
            .RemoteLocationNotes = RemoteLocationNotes
            .Username = Username
            .UserFullname = MyriadUser?.Name
            .MyriadDatabaseName = MyriadDatabase?.DatabaseName
            .MyriadNewsDatabaseName = MyriadNewsDatabase?.DatabaseDescription?.DBName
            .StationId = StationId
            .StationName = StationName

            .PlayoutRemoteConnectionStatus = PlayoutRemoteManagerClient?.ConnectionState
            .PlayoutRemoteAddress = PlayoutRemoteAddress
            .PlayoutRemoteLocationId = PlayoutRemoteLocationId
            .PlayoutRemoteLocationInfo = PlayoutRemoteLocationInfo

            .ConnectionType = ConnectionType
            .ClientApplicationType = ClientApplicationType
            .ClientSoftware = ClientSoftware
            .ClientSoftwareVersionString = ClientSoftwareVersionString
            .ClientUserAgent = ClientUserAgent
            .ConnectDateTimeUtc = ConnectDateTimeUtc
            .LastMessageReceivedDateTimeUtc = LastMessageReceivedDateTimeUtc
            .LastSuccessfulImportMediaId = LastSuccessfulImportMediaId
            .LastSuccessfulImportDateUtc = LastSuccessfulImportDateUtc
        End With

        Return sessionInfo
    End Function

    ''' <summary>
    ''' WithEvents ties LogActionEvent to _MyriadDatabase_LogActionEvent; each assignment through
    ''' the property moves that handler to the new database or detaches it when the value is
    ''' Nothing.
    ''' </summary>
    Private WithEvents _MyriadDatabase As MyriadDatabase

    Public Property MyriadDatabase As MyriadDatabase
        Get
            Return _MyriadDatabase
        End Get
        Set(value As MyriadDatabase)
            ' Uses reference comparison, unlike the Equals checks elsewhere. Clearing the database
            ' also clears Log, StationId (to -1) and StationName. Switching to another database
            ' that is not Nothing keeps the current StationId and Log; only the media event source
            ' follows the new database.
            If value IsNot _MyriadDatabase Then
                _MyriadDatabase = value
                If _MyriadDatabase Is Nothing Then
                    Log = Nothing
                    StationId = -1
                    StationName = Nothing
                End If

                ' _InternalMyriadMedia is WithEvents, so this assignment moves the ActionEvent
                ' handler to the new database's Media, or detaches it when the database is
                ' Nothing.
                _InternalMyriadMedia = _MyriadDatabase?.Media


                NotifyPropertyChanged("MyriadDatabase")
            End If
        End Set
    End Property

    Private WithEvents _InternalMyriadMedia As MyriadMedia

    ''' <summary>
    ''' Stamps each database action log item with the current user's login and reference when a user
    ''' is known, the system-event flag from LogClientApplicationActionsAsSystemEvent and a note
    ''' containing RemoteLocation, then passes it to DirectoryDatabase.AddEventAsync. That call is
    ''' not awaited, so the handler returns before the write completes, and DirectoryDatabase must
    ''' already be set whenever a database is attached.
    ''' </summary>
    Private Sub _MyriadDatabase_LogActionEvent(sender As MyriadDatabase, logItem As EventItem) Handles _MyriadDatabase.LogActionEvent
        If logItem IsNot Nothing Then
            With logItem
                'For new logs, add a marker that it happened from the remote system, so we can filter out the events later
                If MyriadUser IsNot Nothing Then
                    .ContactLoginName = MyriadUser.LoginName
                    .ContactReference = MyriadUser.Reference
                End If
                .IsSystemEvent = LogClientApplicationActionsAsSystemEvent()
                .Notes += String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.FromRemoteItemParenthesesText, RemoteLocation)
            End With
            DirectoryDatabase.AddEventAsync(logItem)
        End If
    End Sub

    ''' <summary>
    ''' Publishes local media actions through AzureMessagingProvider as a MediaAction topic message.
    ''' Actions that themselves arrived as messages (IsReceivedMessage) are not sent again, which
    ''' keeps a received action from being echoed back, and nothing is sent when no engine or
    ''' provider is present. As an Async Sub, the raiser does not wait for the send to finish.
    ''' </summary>
    Private Async Sub _InternalMyriadMedia_ActionEvent(sender As MyriadMedia, e As MyriadMedia.MyriadMediaActionEventArgs) Handles _InternalMyriadMedia.ActionEvent
        If sender Is Nothing OrElse e.IsReceivedMessage OrElse RemoteEditEngine.Current?.AzureMessagingProvider Is Nothing Then Return

        Dim topic As New TopicStructure(TopicStructure.TopicEnum.MediaAction)
        Dim message As New MediaActionMessage With {.e = e}
        Await RemoteEditEngine.Current.AzureMessagingProvider.SendTopicMessageAsync(topic, message)
    End Sub

    ''' <summary>
    ''' -1 means no station is chosen; UpdateConnectionEnabledFeatures treats any negative value as
    ''' no station and falls back to the default features.
    ''' </summary>
    Private _StationId As Integer = -1
    Public Property StationId As Integer
        Get
            Return _StationId
        End Get
        Set(value As Integer)
            With _MyriadDatabase
                'Nb. With the setter you can trigger 2 propertychanged events as the StationId changes
                If Not _StationId.Equals(value) Then
                    _StationId = value
                    If _MyriadDatabase IsNot Nothing Then
                        ' GetStationAttributesId may return a negative value; Max with 0 clamps
                        ' it, so -1 becomes 0. This step also runs when the new station is -1
                        ' while a database is open, and the item counts are then reread for the
                        ' resolved attributes station.
                        AttributesStationId = Max(_MyriadDatabase.GetStationAttributesId(_StationId), 0)
                        _MyriadDatabase.ScheduleStorage.ReadStationsItemCounts(AttributesStationId, True) 'Make sure ItemCounts are updated
                    End If

                    ' A Log and StationName exist only for a station id of 0 or more with an open
                    ' database. Assigning Log goes through its setter, which shuts down the
                    ' previous log first, and StationName is looked up by station id.
                    If _StationId >= 0 AndAlso _MyriadDatabase IsNot Nothing Then
                        Log = _MyriadDatabase.GetPlayoutLog(_StationId, True) 'May be stored in remotely in a connection-specific file, or via a separate message to the remote client
                        StationName = _MyriadDatabase.Stations.Item(_StationId).StationName  'Cached here for compatibility with original RES Client
                    Else
                        Log = Nothing
                        StationName = Nothing
                    End If

                    NotifyPropertyChanged("StationId")
                End If
            End With
        End Set
    End Property

    Private _AttributesStationId As Integer 'For remote editing, we resolve attribute shared stations at this stage for speed
    ''' <summary>The shared Attributes station if different from the behavior station</summary>
    Public Property AttributesStationId As Integer
        Get
            ' Resolved by the StationId setter from GetStationAttributesId; it keeps its last
            ' value when StationId changes while no database is open.
            Return _AttributesStationId
        End Get
        Set(value As Integer)
            If Not _AttributesStationId.Equals(value) Then
                _AttributesStationId = value
                NotifyPropertyChanged("AttributesStationId")
            End If
        End Set
    End Property

    ''' <summary>
    ''' With no station chosen, everything goes back to the defaults. With a present, unexpired
    ''' enabler, the engine's EnabledFeatures are updated from the enabler first, then each
    ''' connection flag becomes an OR of enabler options and engine features; a missing or expired
    ''' enabler also resets to the defaults. Any exception is caught and ignored.
    ''' </summary>
    Friend Sub UpdateConnectionEnabledFeatures(enabler As StationEnablerCodeInfo)
        If _StationId < 0 Then
            ResetEnabledFeaturesToDefaults()
            Return 'No station chosen so we get no more features
        End If

        Try
            If enabler IsNot Nothing AndAlso Not enabler.HasExpired Then
                ' Called with the engine's own EnabledFeatures object before that object is read
                ' on the next line, so the values used for the flags below are read after this
                ' call.
                RemoteEditEngine.Current.UpdateEnabledFeaturesWithEnabler(enabler, RemoteEditEngine.Current.EnabledFeatures)

                Dim enabledFeatures = RemoteEditEngine.Current.EnabledFeatures
                With enabler
                    MyriadCloudSubscription = .MyriadCloudSubscription

                    CanRemoteManageSchedule = .AnywhereSchedule

                    MaxClockCount = .MaxClockCount
                    MaxStationRulesCount = .MaxStationRulesCount

                    ' Or over Booleans is True when any operand is: only AnywhereNews set gives
                    ' True, while none set and MediaManagement False gives False.
                    CanRemoteEditMedia = .AnywhereSchedule Or .AnywherePlus Or .AnywherePro Or .AnywhereNews Or enabledFeatures.MediaManagement

                    ' When AzureStorage is connected and its AutoImporterSettings text is empty or
                    ' whitespace, importer group management is off whatever the enabler says; when
                    ' settings exist or storage is not connected, the enabler options and
                    ' SystemAdministration decide.
                    If MyriadDatabaseCore6.AzureMethods.AzureStorage.IsConnected AndAlso String.IsNullOrWhiteSpace(MyriadDatabaseCore6.AzureMethods.AzureStorage.CurrentSettings.AutoImporterSettings) Then
                        CanRemoteManageImporterGroups = False 'For cloud platforms the user does not manage auto-import groups, so disable APIs
                    Else
                        CanRemoteManageImporterGroups = .AnywherePlus Or .AnywherePro Or enabledFeatures.SystemAdministration
                    End If

                    CanRemoteManageDirectory = .AnywherePlus Or .AnywherePro Or .AnywhereNews Or enabledFeatures.UserManagement

                    ' Same rule as importer groups, driven by the OCPSettings text; outside that
                    ' case only the enabler's AnywherePlus or AnywherePro options grant it.
                    If MyriadDatabaseCore6.AzureMethods.AzureStorage.IsConnected AndAlso String.IsNullOrWhiteSpace(MyriadDatabaseCore6.AzureMethods.AzureStorage.CurrentSettings.OCPSettings) Then
                        CanRemoteManageOcp = False 'For cloud platforms the user doesn't manage Offline Collection Playlist settings - they are handled by the Blueprint
                    Else
                        CanRemoteManageOcp = .AnywherePlus Or .AnywherePro
                    End If

                    CanRemoteAdminister = .AnywherePlus Or .AnywherePro Or enabledFeatures.SystemAdministration

                    CanRemoteAccessMyriadNews = .AnywhereNews Or enabledFeatures.News

                    ' The larger limit wins: 5 from the enabler and 10 from the engine gives 10.
                    ' The per-user session limit below is chosen the same way.
                    MyriadNewsMaxConcurrentUsers = Max(.AnywhereNewsMaxConcurrentUsers, enabledFeatures.NewsMaxConcurrentUsers)

                    MyriadNewsUserMaxSessions = Max(.AnywhereNewsUserMaxSessions, enabledFeatures.NewsUserMaxSessions)

                    ' The user count comes only from the engine features, never from the enabler.
                    MaxUserCount = enabledFeatures.MaxUserCount
                End With
            Else
                ResetEnabledFeaturesToDefaults()
            End If
        Catch ex As Exception
            'Don't update the enabled features 
        End Try
    End Sub

    ''' <summary>
    ''' With an engine feature set, the flags mirror it and schedule management is always off.
    ''' MaxClockCount, MaxStationRulesCount, MyriadCloudSubscription and the news limits keep
    ''' whatever they held. Without an engine feature set, every flag is False, MaxUserCount is 0
    ''' and both max counts become Nothing.
    ''' </summary>
    Private Sub ResetEnabledFeaturesToDefaults()
        If RemoteEditEngine.Current?.EnabledFeatures IsNot Nothing Then
            'Especially set the CORE (Media Manager) and CDA (Directory) features to what the Main RES application has. (We mirror the main applications to AMP)
            With RemoteEditEngine.Current.EnabledFeatures
                CanRemoteManageSchedule = False
                CanRemoteEditMedia = .MediaManagement
                CanRemoteManageDirectory = .UserManagement
                CanRemoteAdminister = .SystemAdministration

                'We are deliberately not going to rely on having an enabler "None" to disable all these iffy enablers
                CanRemoteManageImporterGroups = .AutoImporterAdministration
                CanRemoteManageOcp = .OCPAdministration
                CanRemoteAccessMyriadNews = .News
                MaxUserCount = .MaxUserCount
            End With
        Else
            CanRemoteEditMedia = False
            CanRemoteManageDirectory = False
            CanRemoteAdminister = False
            CanRemoteManageSchedule = False
            CanRemoteManageImporterGroups = False
            CanRemoteManageOcp = False
            CanRemoteAccessMyriadNews = False
            MaxUserCount = 0
            MaxClockCount = Nothing
            MaxStationRulesCount = Nothing
        End If
    End Sub

    ''' <summary>
    ''' WithEvents field: each assignment through the Log property moves the three log handlers
    ''' below to the new log.
    ''' </summary>
    Private WithEvents _Log As MyriadLog

    ''' <summary>Quick way to retrieve a reference to the user's PlayoutLog, whether it is stored locally in a datafile, or on the MyriadRES Connection</summary>
    Public Property Log As MyriadLog
        Get
            Return _Log
        End Get
        Private Set
            ' The outgoing log is shut down before it is replaced. While the current log is
            ' Nothing, assigning Nothing again still raises PropertyChanged; assigning the same
            ' log is a no-op and does not shut it down.
            If _Log Is Nothing OrElse Not _Log.Equals(Value) Then
                _Log?.Shutdown()
                _Log = Value
                NotifyPropertyChanged("Log")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The three log handlers pass their events straight to RemoteEditEngine.Current, which decides
    ''' what to do with them; as Async Sub handlers, the log does not wait for them to finish.
    ''' </summary>
    Private Async Sub _Log_ItemChangedEvent(sender As ILog, e As ILog.LogItemChangedEventArgs) Handles _Log.ItemChangedEvent
        Await RemoteEditEngine.Current.HandlePlayoutLogItemChangedEventAsync(sender, e)
    End Sub

    Private Async Sub _Log_HoursChangedEvent(sender As ILog, e As ILog.LogHoursChangedEventArgs) Handles _Log.HoursChangedEvent
        Await RemoteEditEngine.Current.HandlePlayoutLogHoursChangedEventAsync(sender, e)
    End Sub

    Private Async Sub _Log_HourStartTimesUpdated(sender As MyriadLog, e As MyriadLog.HourStartTimesUpdatedEventArgs) Handles _Log.HourStartTimesUpdated
        Await RemoteEditEngine.Current.HandlePlayoutLogHourStartTimesUpdatedAsync(sender, e)
    End Sub

    ''' <summary>
    ''' Private setter: only UpdateConnectionEnabledFeatures and ResetEnabledFeaturesToDefaults
    ''' change it, as with most of the Can flags below.
    ''' </summary>
    Private _CanRemoteEditMedia As Boolean
    ''' <summary>A very close integration of the RESRemote API would allow simultaneous modification of Play/pause and attribute information (and a simultaneous log change) Hence, it is disabled by default</summary>
    Public Property CanRemoteEditMedia As Boolean
        Get
            Return _CanRemoteEditMedia
        End Get
        Private Set(value As Boolean)
            If Not _CanRemoteEditMedia.Equals(value) Then
                _CanRemoteEditMedia = value
                NotifyPropertyChanged("CanRemoteEditMedia")
            End If
        End Set
    End Property

    Private _CanRemoteManageSchedule As Boolean
    ''' <summary>A very close integration of the RESRemote API would allow simultaneous modification of Play/pause and attribute information (and a simultaneous log change) Hence, it is disabled by default</summary>
    Public Property CanRemoteManageSchedule As Boolean
        Get
            ' Turned on only by an enabler's AnywhereSchedule option; the reset path always turns
            ' it off.
            Return _CanRemoteManageSchedule
        End Get
        Private Set(value As Boolean)
            If Not _CanRemoteManageSchedule.Equals(value) Then
                _CanRemoteManageSchedule = value
                NotifyPropertyChanged("CanRemoteManageSchedule")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Public setter, so unlike most Can flags this one can also be changed from outside the class.
    ''' </summary>
    Private _CanRemoteAdminister As Boolean
    ''' <summary>Enforce the RES Admin rights to be different for MyriadRES without Admin rights (cannot delete items) Hence, it is disabled by default</summary>
    Public Property CanRemoteAdminister As Boolean
        Get
            Return _CanRemoteAdminister
        End Get
        Set(value As Boolean)
            If Not _CanRemoteAdminister.Equals(value) Then
                _CanRemoteAdminister = value
                NotifyPropertyChanged("CanRemoteAdminister")
            End If
        End Set
    End Property


    Private _CanRemoteManageDirectory As Boolean
    ''' <summary>Whether removing accounts, etc is allowed for this user based on their RES Enabler</summary>
    Public Property CanRemoteManageDirectory As Boolean
        Get
            ' Granted by the enabler's AnywherePlus, AnywherePro or AnywhereNews options, or by
            ' the engine's UserManagement feature.
            Return _CanRemoteManageDirectory
        End Get
        Private Set(value As Boolean)
            If Not _CanRemoteManageDirectory.Equals(value) Then
                _CanRemoteManageDirectory = value
                NotifyPropertyChanged("CanRemoteManageDirectory")
            End If
        End Set
    End Property

    Private _CanRemoteManageImporterGroups As Boolean
    ''' <summary>Whether this user is enabled to view/remove Importer Groups (esoteric custom RESAdmin support)</summary>
    Public Property CanRemoteManageImporterGroups As Boolean
        Get
            Return _CanRemoteManageImporterGroups
        End Get
        Private Set(value As Boolean)
            If Not _CanRemoteManageImporterGroups.Equals(value) Then
                _CanRemoteManageImporterGroups = value
                NotifyPropertyChanged("CanRemoteManageImporterGroups")
            End If
        End Set
    End Property

    Private _CanRemoteManageOcp As Boolean
    ''' <summary>Whether this user is enabled to view/remove the OCP properties (esoteric custom RESAdmin support)</summary>
    Public Property CanRemoteManageOcp As Boolean
        Get
            Return _CanRemoteManageOcp
        End Get
        Private Set(value As Boolean)
            If Not _CanRemoteManageOcp.Equals(value) Then
                _CanRemoteManageOcp = value
                NotifyPropertyChanged("CanRemoteManageOcp")
            End If
        End Set
    End Property

    Private _CanRemoteAccessMyriadNews As Boolean
    ''' <summary>Can this user access MyriadNews interactions over RES and AllowMyriadPlaybackViaMyriadNews queries</summary>
    Public Property CanRemoteAccessMyriadNews As Boolean
        Get
            ' Friend setter: code elsewhere in the assembly may change it besides the feature
            ' methods here.
            Return _CanRemoteAccessMyriadNews
        End Get
        Friend Set(value As Boolean)
            If Not _CanRemoteAccessMyriadNews.Equals(value) Then
                _CanRemoteAccessMyriadNews = value
                NotifyPropertyChanged("CanRemoteAccessMyriadNews")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts at -1 until a feature update assigns it; ResetEnabledFeaturesToDefaults sets 0 when
    ''' no engine feature set exists.
    ''' </summary>
    Private _MaxUserCount As Integer = -1
    ''' <summary>When logged in to RES, this set to the User Count to enable changes if we pass expiry info back and forwards to the client</summary>
    Public Property MaxUserCount As Integer
        Get
            Return _MaxUserCount
        End Get
        Friend Set(value As Integer)
            If Not _MaxUserCount.Equals(value) Then
                _MaxUserCount = value
                NotifyPropertyChanged("MaxUserCount")
            End If
        End Set
    End Property

    Private _MaxClockCount As Integer?
    ''' <summary>When logged in to RES, this set to the Max Clock Count, for entitlements for 'stations' as custom clocks are a distinct feature for both RES and RBS</summary>
    Public Property MaxClockCount As Integer?
        Get
            Return _MaxClockCount
        End Get
        Friend Set(value As Integer?)
            ' While the current value is Nothing, any assignment counts as a change, including
            ' Nothing again; otherwise Nullable Equals compares the values, so setting 5 over 5
            ' raises nothing.
            If Not _MaxClockCount.HasValue OrElse Not _MaxClockCount.Equals(value) Then
                _MaxClockCount = value
                NotifyPropertyChanged("MaxClockCount")
            End If
        End Set
    End Property

    Private _MaxStationRulesCount As Integer?
    ''' <summary>When logged in to RES, this set to the Max number of rules for stations</summary>
    Public Property MaxStationRulesCount As Integer?
        Get
            Return _MaxStationRulesCount
        End Get
        Set(value As Integer?)
            ' Same change rule as MaxClockCount.
            If Not _MaxStationRulesCount.HasValue OrElse Not _MaxStationRulesCount.Equals(value) Then
                _MaxStationRulesCount = value
                NotifyPropertyChanged("MaxStationRulesCount")
            End If
        End Set
    End Property

    Private _MyriadCloudSubscription As GarnoBex.MyriadCloudSubscriptionEnum
    ''' <summary>
    ''' Copied from the enabler in UpdateConnectionEnabledFeatures; neither reset path changes it.
    ''' </summary>
    Public Property MyriadCloudSubscription As GarnoBex.MyriadCloudSubscriptionEnum
        Get
            Return _MyriadCloudSubscription
        End Get
        Set(value As GarnoBex.MyriadCloudSubscriptionEnum)
            If Not _MyriadCloudSubscription.Equals(value) Then
                _MyriadCloudSubscription = value
                NotifyPropertyChanged("MyriadCloudSubscription")
            End If
        End Set
    End Property

    Private _MyriadNewsMaxConcurrentUsers As Integer
    ''' <summary>
    ''' Set from the larger of the enabler and engine limits; the reset paths leave it unchanged.
    ''' </summary>
    Public Property MyriadNewsMaxConcurrentUsers As Integer
        Get
            Return _MyriadNewsMaxConcurrentUsers
        End Get
        Set(value As Integer)
            If Not _MyriadNewsMaxConcurrentUsers.Equals(value) Then
                _MyriadNewsMaxConcurrentUsers = value
                NotifyPropertyChanged("MyriadNewsMaxConcurrentUsers")
            End If
        End Set
    End Property

    Private _MyriadNewsUserMaxSessions As Integer
    Public Property MyriadNewsUserMaxSessions As Integer
        Get
            Return _MyriadNewsUserMaxSessions
        End Get
        Set(value As Integer)
            If Not _MyriadNewsUserMaxSessions.Equals(value) Then
                _MyriadNewsUserMaxSessions = value
                NotifyPropertyChanged("MyriadNewsUserMaxSessions")
            End If
        End Set
    End Property

    ''' <summary>Used during the clipboard copy/paste process</summary>
    Public Property MediaItemAttributeCopier As MediaItemAttributeCopier

    ''' <summary>
    ''' Source of the reload that is currently waiting, or Nothing when none is pending; it is
    ''' replaced by each call and cancelled once by ShutdownConnectionAsync.
    ''' </summary>
    Private _TriggerDelayedAttributeReloadCts As CancellationTokenSource

    ''' <summary>
    ''' Calls are merged: each call cancels the reload still waiting from an earlier one, so a
    ''' burst of calls leads to a single reload 2000 ms after the last. Calls at 0, 500 and 1500
    ''' ms give one reload at about 3500 ms. Being Async Sub, it cannot be awaited, so a
    ''' failure is logged below.
    ''' </summary>
    Public Async Sub TriggerDelayedAttributeReloadAsync()
        If _TriggerDelayedAttributeReloadCts IsNot Nothing Then
            _TriggerDelayedAttributeReloadCts.Cancel()
            _TriggerDelayedAttributeReloadCts = Nothing
        End If
        _TriggerDelayedAttributeReloadCts = New CancellationTokenSource
        ' Local copies tie this call to its own source and token even after a later call replaces
        ' the field, so this call's wait is still the one that gets cancelled.
        Dim cts = _TriggerDelayedAttributeReloadCts
        Dim token = _TriggerDelayedAttributeReloadCts.Token

        Try
            Await Task.Delay(2000, token)
            ' Covers a cancellation that lands after the delay has completed but before the reload
            ' starts, and skips the reload when the database has been cleared in the meantime.
            If Not token.IsCancellationRequested AndAlso MyriadDatabase IsNot Nothing Then
                Await MyriadDatabase.CacheAllStationAttributesAsync()
            End If
            ' A later call has put its own source in place, which stays so that it can still be cancelled.
            If _TriggerDelayedAttributeReloadCts Is cts Then _TriggerDelayedAttributeReloadCts = Nothing
        Catch ex As TaskCanceledException
        Catch ex As Exception
            AddToLog("TriggerDelayedAttributeReloadAsync() failed: " & ex.Message, AppLogItemStruct.SourceTypeEnum.Error, RemoteLogging.LoggingLevelEnum.Error)
        End Try
    End Sub

    ''' <summary>Multiple set Favourites model for this connection</summary>
    Private _Favourites As FavouritesModel
    ''' <summary>
    ''' Assignments go through the check below; a setter that runs for a new model also disposes the
    ''' previous one first.
    ''' </summary>
    Public Property Favourites As FavouritesModel
        Get
            Return _Favourites
        End Get
        Set(value As FavouritesModel)
            ' The previous model is disposed before the new one is stored, so assigning Nothing,
            ' as ShutdownConnectionAsync does, releases it; assigning the same instance is a
            ' no-op.
            If _Favourites Is Nothing OrElse Not _Favourites.Equals(value) Then

                If _Favourites IsNot Nothing Then
                    _Favourites.Dispose()
                    _Favourites = Nothing
                End If
                _Favourites = value
                NotifyPropertyChanged("Favourites")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Checks run in order: an existing model returns success without reloading; then a database is
    ''' required; then both a directory database and a user. The model is published to Favourites
    ''' only after LoadAllSetsAsync succeeds, so a failed load leaves Favourites Nothing and a later
    ''' call tries again.
    ''' </summary>
    Friend Async Function InitialiseFavouritesAsync() As Task(Of BooleanResult)
        If _Favourites IsNot Nothing Then Return New BooleanResult(True, MyriadDatabaseCore6.My.Resources.RemoteResources.AlreadyInitialisedText)
        If _MyriadDatabase Is Nothing Then Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.RemoteResources.NoMyriadDatabaseText)
        If _DirectoryDatabase Is Nothing OrElse _MyriadUser Is Nothing Then Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotLoggedInText)

        ' The model is built for the connection's current station and user; changing StationId
        ' afterwards does not update it.
        Dim newFavourites = New FavouritesModel(_MyriadDatabase, My.Application.SharedSettings)
        With newFavourites
            .StationId = _StationId
            .CurrentUser = _MyriadUser
            Try
                Await .LoadAllSetsAsync(True)
            Catch ex As Exception
                Return New BooleanResult(ex) With {.FailMessage = MyriadDatabaseCore6.My.Resources.RemoteResources.CouldNotLoadFavouritesSetsText}
            End Try
        End With

        Favourites = newFavourites
        Return New BooleanResult(True)
    End Function

    ''' <summary>
    ''' Subscriptions are keyed by the pair (station id, notificationReference). Any existing entry
    ''' for the pair is removed first so the Dictionary Add below cannot meet a duplicate key. A
    ''' Nothing log returns a plain failure before any debug tracing starts.
    ''' </summary>
    Public Async Function RequestLogChangeNotificationAsync(playoutLog As MyriadLog, startHourUtc As Date, endHourUtc As Date, notificationReference As Integer) As Task(Of BooleanResult)
        If playoutLog Is Nothing Then Return BooleanResult.FalseResult()

        ___BRDebug.EnterMethod2(DebugMode.RemoteEditing, $"stationId: {playoutLog.StationId}, start: {startHourUtc}, end: {endHourUtc}, notificationReference: {notificationReference}")
        Try
            RemoveLogChangeNotification(playoutLog.StationId, notificationReference)

            ' Created in both paths; in the storage-connected path it is stored without
            ' SetupNotification or a handler, only so the Friend lookup methods below can match
            ' the range.
            Dim notification As New SqlNotification("AnywhereLog", MyriadDatabase.GetDatabaseConnectionString(), True)
            With notification
                If MyriadDatabaseCore6.AzureMethods.AzureStorage.IsConnected Then
                    SyncLock _LogNotificationsObject
                        Dim notificationKey = New Tuple(Of Integer, Integer)(playoutLog.StationId, notificationReference)
                        _LogNotifications.Add(notificationKey, New NotificationSubscriber With {.SqlNotification = notification, .StartHourUtc = startHourUtc, .EndHourUtc = endHourUtc})
                    End SyncLock
                    ___BRDebug.Append("Added to Notifications for Messaging callback", DebugMode.RemoteEditing, DebugIndent.None)
                    Return BooleanResult.TrueResult()
                End If

                ' The hour range is turned into sequence indexes by GetSequenceWithHourStartIndex,
                ' and the log rewrites the SQL text through ProcessSqlString before it is
                ' registered.
                Dim notificationParams = MyriadLog.GetSqlNotificationParams(MyriadLog.GetSequenceWithHourStartIndex(startHourUtc), MyriadLog.GetSequenceWithHourStartIndex(endHourUtc), Nothing)
                notificationParams.CommandString = playoutLog.ProcessSqlString(notificationParams.CommandString)
                Dim result = .SetupNotification(notificationParams.CommandString, notificationParams.Params, False)
                ' If setup fails, nothing is stored and False is returned. On success, the handler
                ' is attached and the entry stored before StartNotificationAsync, so a trigger
                ' soon after start finds its entry; a failed start returns False but leaves the
                ' entry stored until it is removed.
                If result Then
                    AddHandler notification.NotificationTriggered, AddressOf LogNotificationTriggered
                    SyncLock _LogNotificationsObject
                        Dim notificationKey = New Tuple(Of Integer, Integer)(playoutLog.StationId, notificationReference)
                        _LogNotifications.Add(notificationKey, New NotificationSubscriber With {.SqlNotification = notification, .StartHourUtc = startHourUtc, .EndHourUtc = endHourUtc})
                    End SyncLock
                    result = Await .StartNotificationAsync()
                End If

                ___BRDebug.Append($"result: '{result.ToString}'", DebugMode.RemoteEditing, DebugIndent.None)
                Return New BooleanResult(result)
            End With
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.RemoteEditing, "")
        End Try
    End Function

    Public Sub RemoveLogChangeNotification(logStationId As Integer, notificationReference As Integer)
        ' -1 stands for the connection's current station, so callers can remove a subscription
        ' without knowing the station id.
        If logStationId = -1 Then logStationId = _StationId
        SyncLock _LogNotificationsObject
            With _LogNotifications
                'Now find the right subscriber, and remove it
                Dim NotificationKey = New Tuple(Of Integer, Integer)(logStationId, notificationReference)
                Dim Subscriber As NotificationSubscriber = Nothing
                ' An unknown key does nothing. For a known key, the handler is detached and the
                ' SQL notification stopped and released before the entry is removed.
                ' ShutdownConnectionAsync calls this while already holding the same lock; SyncLock
                ' is re-entrant on one thread, so that nested call does not block.
                If .TryGetValue(NotificationKey, Subscriber) Then
                    RemoveHandler Subscriber.SqlNotification.NotificationTriggered, AddressOf Me.LogNotificationTriggered
                    If Subscriber.SqlNotification IsNot Nothing Then Subscriber.SqlNotification.StopNotification()
                    Subscriber.SqlNotification = Nothing
                    Try
                        .Remove(NotificationKey)
                    Catch ex As Exception
                    End Try
                End If
            End With
        End SyncLock
    End Sub

    Friend Function GetLogNotificationForDate(testDateUtc As Date) As KeyValuePair(Of Tuple(Of Integer, Integer), NotificationSubscriber)
        SyncLock _LogNotificationsObject
            ' Returns the first entry for which IsInRange holds for the date and the entry's hour
            ' range. With no match it returns the default pair, whose Key and Value are both
            ' Nothing, so callers must test Value. Dictionary order is not defined when several
            ' ranges match.
            Return (From n In _LogNotifications Where IsInRange(testDateUtc, n.Value.StartHourUtc, n.Value.EndHourUtc)).Select(Function(n) n).FirstOrDefault
        End SyncLock
    End Function
    Friend Function GetLogNotificationForDateRange(startDateUtc As Date, endDateUtc As Date) As KeyValuePair(Of Tuple(Of Integer, Integer), NotificationSubscriber)
        SyncLock _LogNotificationsObject
            ' Same as GetLogNotificationForDate, but matches any subscription whose hour range
            ' overlaps the given range, using DatesOverlap.
            Return (From n In _LogNotifications Where DatesOverlap(startDateUtc, endDateUtc, n.Value.StartHourUtc, n.Value.EndHourUtc)).Select(Function(n) n).FirstOrDefault
        End SyncLock
    End Function

    Private Shared Function DatesOverlap(aStart As Date, aEnd As Date, bStart As Date, bEnd As Date) As Boolean
        ' Inclusive overlap: each range starts no later than the other ends. 10:00 to 12:00 and
        ' 12:00 to 14:00 overlap because touching ends count; 10:00 to 11:00 and 12:00 to 13:00 do
        ' not.
        Return aStart <= bEnd AndAlso Not bStart > aEnd
    End Function

    ''' <summary>
    ''' Guards every read and write of _LogNotifications, including the enumerating lookups, since
    ''' SQL notifications can fire on other threads.
    ''' </summary>
    Private ReadOnly _LogNotificationsObject As New Object
    Private ReadOnly _LogNotifications As New Dictionary(Of Tuple(Of Integer, Integer), NotificationSubscriber)
    ''' <summary>
    ''' Finds the entry by the SqlNotification that fired and removes it, so each log subscription
    ''' fires once; the client must request again to hear of further changes. For Relay connections
    ''' the client then gets LogChangeNotification with the station id and reference; other
    ''' connection types only lose the subscription.
    ''' </summary>
    Friend Sub LogNotificationTriggered(sender As SqlNotification, e As SqlNotificationEventArgs)
        'Find the matching entry
        Dim Subscriber As KeyValuePair(Of Tuple(Of Integer, Integer), NotificationSubscriber)
        SyncLock _LogNotificationsObject
            Subscriber = (From n In _LogNotifications Where n.Value?.SqlNotification Is sender).Select(Function(n) n).FirstOrDefault
        End SyncLock
        ' A trigger from a notification that is no longer registered finds the default pair, whose
        ' Value is Nothing, and is ignored.
        If Subscriber.Value IsNot Nothing Then
            RemoveLogChangeNotification(Subscriber.Key.Item1, Subscriber.Key.Item2)

            Select Case ConnectionType
                Case SessionInformation.ConnectionTypeEnum.Relay
                    Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()
                    If hubContext IsNot Nothing Then
                        Try
                            ' Clients.Client expects a SignalR connection id, so this relies on
                            ' SessionId holding the hub connection's id. Errors from the call are
                            ' swallowed so a vanished client cannot break the notification thread.
                            hubContext.Clients.Client(SessionId).LogChangeNotification(Subscriber.Key.Item1, Subscriber.Key.Item2)
                        Catch ex As Exception
                        End Try
                    End If
            End Select
        End If
    End Sub

    Public Async Function RequestMediaChangeNotificationAsync(connection As ConnectionSr, startMediaId As Integer, endMediaId As Integer, notificationReference As Integer) As Task(Of BooleanResult)
        ___BRDebug.EnterMethod2(DebugMode.RemoteEditing, $" start: {startMediaId}, end: {endMediaId}")
        Try
            ' Media subscriptions are keyed by notificationReference alone, so a second request
            ' with the same reference replaces the first, whatever its range.
            RemoveMediaChangeNotification(notificationReference)

            Dim notification As New SqlNotification("AnywhereMedia", MyriadDatabase.GetDatabaseConnectionString(), True)
            With notification
                If MyriadDatabaseCore6.AzureMethods.AzureStorage.IsConnected Then
                    SyncLock _MediaNotificationsLockObject
                        _MediaNotifications.Add(notificationReference, New NotificationSubscriber With {.SqlNotification = notification, .StartMediaId = startMediaId, .EndMediaId = endMediaId})
                    End SyncLock
                    ___BRDebug.Append("Added to Notifications for Messaging callback", DebugMode.RemoteEditing, DebugIndent.None)
                    Return BooleanResult.TrueResult()
                End If

                ' Both ends are inclusive, so a range of 100 to 200 watches ids 100 and 200 as
                ' well as those between; the query reads LastModifiedDateUtc so an edit to any of
                ' those rows changes its result.
                Dim sql = "SELECT [Media].[LastModifiedDateUtc] FROM dbo.Media WHERE [MediaId]>=@StartId AND [MediaId]<=@EndId ORDER BY MediaId ASC;"
                Dim parameters As New List(Of SqlNotification.NotificationParameter) From {
                    New SqlNotification.NotificationParameter("@StartId", startMediaId),
                    New SqlNotification.NotificationParameter("@EndId", endMediaId)
                }
                Dim result = .SetupNotification(New SqlNotification.NotificationParams(sql, parameters), False)
                ' Same order as the log path: the handler is attached and the entry stored before
                ' starting, and a failed setup stores nothing.
                If result Then
                    AddHandler notification.NotificationTriggered, AddressOf MediaNotificationTriggered
                    SyncLock _MediaNotificationsLockObject
                        _MediaNotifications.Add(notificationReference, New NotificationSubscriber With {.SqlNotification = notification, .StartMediaId = startMediaId, .EndMediaId = endMediaId})
                    End SyncLock
                    result = Await .StartNotificationAsync()
                End If

                ___BRDebug.Append($"result: '{result.ToString}'", DebugMode.RemoteEditing, DebugIndent.None)
                Return New BooleanResult(result)
            End With
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.RemoteEditing, "")
        End Try
    End Function

    Public Sub RemoveMediaChangeNotification(notificationReference As Integer)
        SyncLock _MediaNotificationsLockObject
            With _MediaNotifications

                'Now find the right subscriber, and remove it
                Dim Subscriber As NotificationSubscriber = Nothing
                ' An unknown reference does nothing; otherwise the handler is detached and the
                ' notification stopped and released before the entry is removed, as for log
                ' subscriptions.
                If .TryGetValue(notificationReference, Subscriber) Then
                    RemoveHandler Subscriber.SqlNotification.NotificationTriggered, AddressOf Me.MediaNotificationTriggered
                    If Subscriber.SqlNotification IsNot Nothing Then Subscriber.SqlNotification.StopNotification()
                    Subscriber.SqlNotification = Nothing
                    Try
                        .Remove(notificationReference)
                    Catch ex As Exception
                    End Try
                End If
            End With
        End SyncLock
    End Sub

    Friend Function GetMediaNotificationForMediaId(mediaId As Integer) As KeyValuePair(Of Integer, NotificationSubscriber)
        SyncLock _MediaNotificationsLockObject
            ' With no subscription covering the id this returns the default pair, whose Value is
            ' Nothing.
            Return (From n In _MediaNotifications Where IsInRange(mediaId, n.Value.StartMediaId, n.Value.EndMediaId)).Select(Function(n) n).FirstOrDefault
        End SyncLock
    End Function

    ''' <summary>
    ''' Guards _MediaNotifications in the same way _LogNotificationsObject guards the log
    ''' subscriptions.
    ''' </summary>
    Private ReadOnly _MediaNotificationsLockObject As New Object
    Private ReadOnly _MediaNotifications As New Dictionary(Of Integer, NotificationSubscriber)
    ''' <summary>
    ''' Unlike log notifications, the client is told first and the subscription removed afterwards,
    ''' and only on Relay connections; for other connection types the entry stays registered.
    ''' </summary>
    Friend Sub MediaNotificationTriggered(sender As SqlNotification, e As SqlNotificationEventArgs)
        'Find the matching entry
        Dim Subscriber As KeyValuePair(Of Integer, NotificationSubscriber)
        SyncLock _MediaNotificationsLockObject
            Subscriber = (From n In _MediaNotifications Where n.Value?.SqlNotification Is sender).Select(Function(n) n).FirstOrDefault
        End SyncLock
        If Subscriber.Value IsNot Nothing Then
            Select Case ConnectionType
                Case SessionInformation.ConnectionTypeEnum.Relay
                    Dim HubContext = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr)()
                    If HubContext IsNot Nothing Then
                        Try
                            ' Called late-bound through Object because this hub context is fetched
                            ' without the typed callback interface. The removal sits in the same
                            ' Try, so if the call throws, the subscription is not removed.
                            CType(HubContext.Clients.Client(SessionId), Object).MediaChangeNotification(Subscriber.Key)

                            'For security reasons we don't leave media change notifications open
                            RemoveMediaChangeNotification(Subscriber.Key)
                        Catch ex As Exception
                        End Try
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' One record type for both kinds of subscription: log entries fill the hour fields, media
    ''' entries the MediaId fields, and the unused pair keeps its default values.
    ''' </summary>
    Friend Class NotificationSubscriber
        Public SqlNotification As SqlNotification
        Public Property StartHourUtc As Date
        Public Property EndHourUtc As Date
        Public Property StartMediaId As Integer
        Public Property EndMediaId As Integer

        Public Sub New()
        End Sub

    End Class

    Private _SmartInfoEngine As SmartInfo.SmartInfoEngine
    ''' <summary>Keep the engines properties in sync. Do not set this to Nothing directly, always call <seealso cref="ShutdownSmartInfoEngine"/></summary>
    Public Property SmartInfoEngine As SmartInfo.SmartInfoEngine
        Get
            'Just make sure that if anything tries to access the later the engine exists
            If _SmartInfoEngine Is Nothing Then
                ' Created on first read for station 0, using the open database's SmartInfo
                ' settings, so reading this property needs MyriadDatabase to be set.
                _SmartInfoEngine = New SmartInfo.SmartInfoEngine(0, MyriadDatabase, 0, MyriadDatabase.DatabaseSettings.SmartInfo, True, True)
            End If

            Return _SmartInfoEngine
        End Get
        Set(value As SmartInfo.SmartInfoEngine)
            ' The outgoing engine is disposed before the new one is stored. Assigning Nothing here
            ' would let the next read create a fresh engine, which is why ShutdownSmartInfoEngine
            ' exists.
            If _SmartInfoEngine Is Nothing OrElse Not _SmartInfoEngine.Equals(value) Then
                _SmartInfoEngine?.Dispose()
                _SmartInfoEngine = value
                NotifyPropertyChanged("SmartInfoEngine")
            End If
        End Set
    End Property
    '''<summary>Use to prevent a closed connection references triggering an exception while it tries to re-open separately to the Connection instance</summary>
    Public Sub ShutdownSmartInfoEngine()
        ' Disposes and clears the engine without going through the getter, so no new engine is
        ' created during shutdown.
        If _SmartInfoEngine IsNot Nothing Then
            _SmartInfoEngine?.Dispose()
            _SmartInfoEngine = Nothing
            NotifyPropertyChanged("SmartInfoEngine")
        End If
    End Sub

    Private _ResearchEngine As Research.ResearchEngine
    ''' <summary>Keep the engines properties in sync. Do not set this to Nothing directly, always call <seealso cref="ShutdownResearchEngine"/></summary>
    ''' <remarks>Because Research doesn't have a server application running it can only be run from the local RES application, so the relay of it to a remote ConnectionSR is convoluted as the desktop UI current doesn't trigger a query on the Connection (merely on itself)</remarks>
    Public Property ResearchEngine As Research.ResearchEngine
        Get
            Return _ResearchEngine
        End Get
        Set(value As Research.ResearchEngine)
            ' Unlike SmartInfoEngine, the previous engine is not disposed when replaced.
            If _ResearchEngine Is Nothing OrElse Not _ResearchEngine.Equals(value) Then
                _ResearchEngine = value
                NotifyPropertyChanged("ResearchEngine")
            End If
        End Set
    End Property

    ''' <summary>Use to prevent a closed connection references triggering an exception while it tries to re-open separately to the Connection instance</summary>
    Public Sub ShutdownResearchEngine()
        ' Clears the reference only; the engine is not disposed.
        If _ResearchEngine IsNot Nothing Then
            _ResearchEngine = Nothing
            NotifyPropertyChanged("ResearchEngine")
        End If
    End Sub

    Public Async Function InitialiseResearchEngineAsync(researchStationId As Integer, enabler As StationEnablerCodeInfo) As Task(Of Boolean)
        Dim isNewEngine As Boolean
        If _ResearchEngine Is Nothing Then
            ' The new engine is given the SmartInfoEngine property, which creates that engine if
            ' needed, so MyriadDatabase must already be open.
            Dim newEngine = New Research.ResearchEngine With {.MyriadDatabase = _MyriadDatabase, .SmartInfoEngine = SmartInfoEngine}
            ResearchEngine = newEngine
            isNewEngine = True
        End If

        ' Reloads when the requested station differs or the engine is new. VB's Or evaluates
        ' both sides, so GetStationId runs even for a new engine. The view model is built from
        ' the requested station.
        If Not ResearchEngine.GetStationId() = researchStationId Or isNewEngine Then
            ' The view model carries the enabler, so the research engine's station information
            ' reflects the entitlements passed in.
            Dim viewModel = MyriadDatabase.GetStationInfoViewModel(researchStationId)
            viewModel.EnablerCodeInfo = enabler
            ResearchEngine.StationInfo = viewModel
            Await ResearchEngine.LoadInformationAsync()
        End If

        ' Returns True in every path that does not throw; failures surface as exceptions from the
        ' view model or loading calls.
        Return True
    End Function

    Public Function InitialiseInstance(baseLoggingPath As String, silentMode As Boolean) As Boolean
        ___BRDebug.EnterMethod2(DebugMode.RemoteEditing, "")

        ' Reads MyriadUser.LoginName without a check, so MyriadUser must be set before this is
        ' called.
        ___BRDebug.Append($"Starting Connection Instance for '{MyriadUser.LoginName}'", DebugMode.RemoteEditing, DebugIndent.None)
        If Not IsGaldeLioSystemAccount Then
            ' Log and error files are set up under baseLoggingPath, named from the login after
            ' SanitiseFilename, before the first AddToLog call below.
            Logging.SetupLogging(baseLoggingPath, SanitiseFilename(MyriadUser.LoginName, ""), AppLog.FileFlags.LogFile Or AppLog.FileFlags.ErrorFile, silentMode)
        End If
        AddToLog(MyriadDatabaseCore6.My.Resources.RemoteResources.SessionStartedText)

        ___BRDebug.ExitMethod2(DebugMode.RemoteEditing, "")
        Return True
    End Function

    ''' <summary>
    ''' Order matters: metrics first, then open file streams, the playout remote client, both
    ''' notification sets, the log, the staging directory, the news database, favourites and finally
    ''' the main database, whose setter also clears Log, StationId and StationName. Only the metrics
    ''' block is guarded by Disconnecting; the rest runs again on a repeat call and copes with
    ''' already-cleared state.
    ''' </summary>
    Public Async Function ShutdownConnectionAsync() As Task
        ___BRDebug.EnterMethod2(DebugMode.RemoteEditing, "")

        If Not Disconnecting Then
            Disconnecting = True
            _TriggerDelayedAttributeReloadCts?.Cancel()

            ' The duration is sent in milliseconds as text, so a 90-second session gives 90000.
            Dim connectionDuration = Date.UtcNow - ConnectDateTimeUtc
            Dim properties As New Dictionary(Of String, String)
            properties("connectionDuration") = CStr(connectionDuration.TotalMilliseconds)
            properties("ConnectionType") = ConnectionType.ToString
            properties("ClientSoftware") = ClientSoftware
            properties("ClientSoftwareVersionString") = ClientSoftwareVersionString
            ' Playout statistics are included only when a playout remote client exists; it adds
            ' its own properties to the same dictionary.
            If PlayoutRemoteManagerClient IsNot Nothing Then
                properties("usedPlayoutRemote") = CStr(1)
                PlayoutRemoteManagerClient.AddFeaturesUseStatistics(properties)
            End If
            properties("DownloadedFileCount") = ToInvariantString(DownloadedFileCount)
            properties("UploadedFileCount") = ToInvariantString(UploadedFileCount)
            _Metrics.TrackEvent("ConnectionClosed", properties, Nothing)
        End If

        ' Only each transfer's FileStream is disposed here; the entries stay in FileTransfers and
        ' their Transfer objects are not disposed.
        For Each thisTransfer In FileTransfers
            If thisTransfer?.Transfer?.FileStream IsNot Nothing Then
                thisTransfer.Transfer.FileStream.Dispose()
            End If
        Next

        If _PlayoutRemoteManagerClient IsNot Nothing Then
            Await _PlayoutRemoteManagerClient.DisconnectAsync()
            ' Clearing the property also sets _PlayoutRemoteMediaEngine to Nothing, so WithEvents
            ' detaches both event sources.
            PlayoutRemoteManagerClient = Nothing
        End If

        Try
            SyncLock _LogNotificationsObject
                ' ToList snapshots the keys because RemoveLogChangeNotification removes from the
                ' dictionary being walked; that call takes the same lock again on this thread.
                For Each logNotification In _LogNotifications.ToList
                    RemoveLogChangeNotification(logNotification.Key.Item1, logNotification.Key.Item2)
                Next
            End SyncLock
        Catch ex As Exception
        End Try

        ' Shuts the playout log down through the Log setter before the databases are closed.
        Log = Nothing

        Try
            SyncLock _MediaNotificationsLockObject
                For Each mediaNotification In _MediaNotifications.ToList
                    RemoveMediaChangeNotification(mediaNotification.Key)
                Next
            End SyncLock
        Catch ex As Exception
        End Try

        ' Each session's uploads are staged under a folder named by SessionId; a failed delete is
        ' reported and written to the console, and shutdown continues.
        Dim stagingDirectory = IO.Path.Combine(My.Application.RemoteEditServerSettings.StagingDirectory, SessionId)
        If IO.Directory.Exists(stagingDirectory) Then
            Try
                FileIO.FileSystem.DeleteDirectory(stagingDirectory, FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch ex As Exception
                Console.WriteLine(___BRDebug.ReportError($"removing the connection's staging directory '{stagingDirectory}'", ex, True, False))
            End Try
        End If

        If MyriadNewsDatabase IsNot Nothing Then
            MyriadNewsDatabase.CloseDatabase()
            MyriadNewsDatabase = Nothing
        End If

        If Favourites IsNot Nothing Then
            Favourites = Nothing
        End If

        ' Closing the main database last, after the news database and favourites that were built
        ' on it.
        If MyriadDatabase IsNot Nothing Then
            MyriadDatabase.CloseDatabase()
            MyriadDatabase = Nothing
        End If

        AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.SessionEndedParenthesesText, SessionId))
        ___BRDebug.ExitMethod2(DebugMode.RemoteEditing, "")
    End Function

    Private _Logging As New AppLog
    Public Property Logging As AppLog
        Get
            Return _Logging
        End Get
        Set(value As AppLog)
            If _Logging Is Nothing OrElse Not _Logging.Equals(value) Then
                _Logging = value
                NotifyPropertyChanged("Logging")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns without logging when the server settings are missing or for system accounts.
    ''' Otherwise the item is kept only when level is at or below the configured LoggingLevel,
    ''' comparing the enum's numeric values; it is tagged with GetShortSessionId, prefixed with the
    ''' quoted login, added to Logging and relayed through LogItemAdded.
    ''' </summary>
    Public Sub AddToLog(message As String, Optional type As AppLogItemStruct.SourceTypeEnum = AppLogItemStruct.SourceTypeEnum.App, Optional level As RemoteLogging.LoggingLevelEnum = RemoteLogging.LoggingLevelEnum.Alert)
        ___BRDebug.EnterMethod2(DebugMode.RemoteEditing, $"LOG: {If(MyriadUser?.LoginName, "")}: {message}")
        ___BRDebug.Append($"AddToLog: '{message}'", DebugMode.RemoteEditing, DebugIndent.None)

        If My.Application?.RemoteEditServerSettings Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.RemoteEditing, "No RES Settings")
            Exit Sub
        End If

        If IsGaldeLioSystemAccount Then
            ___BRDebug.ExitMethod2(DebugMode.RemoteEditing, ".")
            Exit Sub 'Don't log server-to-server connections
        End If

        If level <= My.Application.RemoteEditServerSettings.LoggingLevel Then
            Dim logItem = New AppLogItemStruct(type, GetShortSessionId, $"'{If(MyriadUser?.LoginName, "")}': {message}")
            Me.Logging?.Add(logItem)
            RaiseEvent LogItemAdded(Me, logItem)
        End If

        ___BRDebug.ExitMethod2(DebugMode.RemoteEditing, "")
    End Sub

    ''' <summary>This event is relayed to the Environment log so activity can be traced in the VB6 Remote Editing Client UI and full activity is logged on this connection separately if supplied to this override too. It is fired from AddToLog</summary>
    Public Event LogItemAdded As Action(Of RemoteConnection, AppLogItemStruct)

    ''' <summary>
    ''' Reported in the ConnectionClosed metrics; updated by transfer code elsewhere in the
    ''' assembly.
    ''' </summary>
    Friend DownloadedFileCount As Integer
    Friend UploadedFileCount As Integer

    Private _TimeAsWordsProvider As TimeAsWords
    Public Property TimeAsWordsProvider As TimeAsWords
        Get
            ' Created on first read, so the getter never returns Nothing unless Nothing was
            ' assigned after the last read.
            If _TimeAsWordsProvider Is Nothing Then _TimeAsWordsProvider = New TimeAsWords
            Return _TimeAsWordsProvider
        End Get
        Set(value As TimeAsWords)
            If _TimeAsWordsProvider Is Nothing OrElse Not _TimeAsWordsProvider.Equals(value) Then
                _TimeAsWordsProvider = value
                NotifyPropertyChanged("TimeAsWordsProvider")
            End If
        End Set
    End Property

#Region "Playout Remote State"
    Private _PlayoutRemoteAddress As String
    ''' <summary>Basically the IPAddress followed by a colon and then the port</summary>
    Public Property PlayoutRemoteAddress As String
        Get
            Return _PlayoutRemoteAddress
        End Get
        Set(value As String)
            If _PlayoutRemoteAddress Is Nothing OrElse Not _PlayoutRemoteAddress.Equals(value) Then
                _PlayoutRemoteAddress = value
                NotifyPropertyChanged("PlayoutRemoteAddress")
            End If
        End Set
    End Property

    Private _PlayoutRemoteLocationInfo As LocationInfo
    ''' <summary>Hanging around here partly cos I'm not sure what is eventually going to "control" the PlayoutRemoteClient. Might be best if the user application knows what is going on, in which case this can sit on the SessionInformation, as a copy of the real thing that hangs around inside the PlayoutRemoteClientConnection, which is stateless for a reason</summary>
    Public Property PlayoutRemoteLocationInfo As LocationInfo
        Get
            Return _PlayoutRemoteLocationInfo
        End Get
        Set(value As LocationInfo)
            If _PlayoutRemoteLocationInfo Is Nothing OrElse Not _PlayoutRemoteLocationInfo.Equals(value) Then
                _PlayoutRemoteLocationInfo = value
                NotifyPropertyChanged("PlayoutRemoteLocationInfo")
            End If
        End Set
    End Property

    Private _PlayoutRemoteLocationId As Integer
    ''' <summary>Shouldn't be -1 or max-int</summary>
    Public Property PlayoutRemoteLocationId As Integer
        Get
            Return _PlayoutRemoteLocationId
        End Get
        Set(value As Integer)
            If Not _PlayoutRemoteLocationId.Equals(value) Then
                _PlayoutRemoteLocationId = value
                NotifyPropertyChanged("PlayoutRemoteLocationId")
            End If
        End Set
    End Property

    Private WithEvents _PlayoutRemoteManagerClient As PlayoutManagerClient

    Public Property PlayoutRemoteManagerClient As PlayoutManagerClient
        Get
            Return _PlayoutRemoteManagerClient
        End Get
        Set(value As PlayoutManagerClient)
            ' The media engine field is kept in step with the client, so its WithEvents handlers
            ' move to the new client's MediaEngineRemote, or detach when the client is Nothing.
            If _PlayoutRemoteManagerClient Is Nothing OrElse Not _PlayoutRemoteManagerClient.Equals(value) Then
                _PlayoutRemoteManagerClient = value
                _PlayoutRemoteMediaEngine = _PlayoutRemoteManagerClient?.MediaEngineRemote

                NotifyPropertyChanged("PlayoutRemoteManagerClient")
            End If
        End Set
    End Property

    Private Sub _PlayoutRemoteManagerClient_ConnectionStateException(sender As PlayoutManagerClient, e As RemoteClientConnectionBase.ConnectionStateExceptionEventArgs) Handles _PlayoutRemoteManagerClient.ConnectionStateException
        ' Connection failures are logged with the full exception text, retries with only the
        ' exception type name; other states are not logged here.
        Select Case e.State
            Case RemoteClientConnectionBase.ConnectionStateExceptionStateEnum.ConnectionFailed
                Me.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.FailedToConnectToItemDescText, PlayoutRemoteAddress, e.Ex?.ToString))

            Case RemoteClientConnectionBase.ConnectionStateExceptionStateEnum.ConnectionFailureTryingAgain
                Me.AddToLog(String.Format(Localisation.My.Resources.GeneralResources.RetryingConnectionToValueText, PlayoutRemoteAddress, If(e.Ex IsNot Nothing, "(" & TypeName(e.Ex) & ")", "")))

        End Select
    End Sub

    Public Property ReturnQAEEvents As Boolean
        Get
            Return _ReturnQAEEvents
        End Get
        Set(value As Boolean)
            ' Gates the four Qae relay handlers below; other playout events are relayed whatever
            ' this flag is.
            If Not _ReturnQAEEvents.Equals(value) Then
                _ReturnQAEEvents = value
                NotifyPropertyChanged("ReturnQAEEvents")
            End If
        End Set
    End Property

    Private _ReturnQAEEvents As Boolean

    Private WithEvents _PlayoutRemoteMediaEngine As MediaEngineRemote

#End Region
#Region "PlayoutRemoteManagerCallback"

    Private Sub _PlayoutRemoteManagerClient_ConnectionStateChanged(sender As PlayoutManagerClient, e As RemoteClientConnectionBase.StateChangeEventArgs) Handles _PlayoutRemoteManagerClient.ConnectionStateChanged
        ' Nothing at all happens for non-Relay connections, not even the log entries.
        If Me.ConnectionType = SessionInformation.ConnectionTypeEnum.Relay Then
            ' The media engine may only exist once connected, so it is re-read on each state
            ' change to bind its events.
            Me._PlayoutRemoteMediaEngine = Me._PlayoutRemoteManagerClient?.MediaEngineRemote 'Trigger WithEvents to bind callbacks
            Select Case e.ConnectionState
                Case ConnectionStateEnum.Open
                    Me.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.ConnectedToItemText, PlayoutRemoteAddress))
                    ' On each open, the client asks the playout system for QAE and split player
                    ' events, so the request is repeated after a reconnection.
                    sender.RequestQaeEvents = True
                    sender.RequestSplitPlayerEvents = True

                Case ConnectionStateEnum.Closed
                    Me.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.ConnectionToItemClosedText, PlayoutRemoteAddress))

                Case ConnectionStateEnum.Faulted
                    Me.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.ConnectionToItemFaultedText, PlayoutRemoteAddress))

                Case ConnectionStateEnum.Connecting
                    Me.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.ConnectingToItemText, PlayoutRemoteAddress), level:=RemoteLogging.LoggingLevelEnum.Informational)

                Case ConnectionStateEnum.Retrying
                    Me.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.RetryingConnectionToItemText, PlayoutRemoteAddress), level:=RemoteLogging.LoggingLevelEnum.Informational)

            End Select
            Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()
            If hubContext IsNot Nothing Then
                Try
                    ' Every state change is relayed, including ones not logged above; errors from
                    ' the hub call are swallowed.
                    hubContext.Clients.Client(Me.SessionId).PlayoutRemoteConnectionStateChanged(e) 'Relay the Remote Client state change to the signalR Hub Connection
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub _PlayoutRemoteManagerClient_QaeEvent(sender As PlayoutManagerClient, params As IPlayoutManagerCallback.QaeCallbackParams) Handles _PlayoutRemoteManagerClient.QaeEvent
        ' Forwarded only for Relay connections whose client asked for QAE events through
        ' ReturnQAEEvents.
        If Me.ConnectionType = SessionInformation.ConnectionTypeEnum.Relay AndAlso Me.ReturnQAEEvents Then
            Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()
            If hubContext IsNot Nothing Then
                Try
                    hubContext.Clients.Client(Me.SessionId).PlayoutRemoteQaeEventCallback(params)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub _PlayoutRemoteManagerClient_QaeItemPositionUpdateEvent(sender As PlayoutManagerClient, itemReference As Integer, newPosition As QaeBase.QaeItemPositionUpdate) Handles _PlayoutRemoteManagerClient.QaeItemPositionUpdateEvent
        ' Same gates as the QAE event relay: Relay connection and ReturnQAEEvents set.
        If Me.ConnectionType = SessionInformation.ConnectionTypeEnum.Relay AndAlso Me.ReturnQAEEvents Then
            Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()
            If hubContext IsNot Nothing Then
                Try
                    hubContext.Clients.Client(Me.SessionId).PlayoutRemoteQaeItemPositionUpdate(itemReference, newPosition)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub _PlayoutRemoteManagerClient_QaeItemsUpdated(sender As PlayoutManagerClient, items As QaeItems) Handles _PlayoutRemoteManagerClient.QaeItemsUpdated
        ' Same gates as the other QAE relays.
        If Me.ConnectionType = SessionInformation.ConnectionTypeEnum.Relay AndAlso Me.ReturnQAEEvents Then
            Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()
            If hubContext IsNot Nothing Then
                Try
                    hubContext.Clients.Client(Me.SessionId).PlayoutRemoteQaeItemsUpdate(items)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub _PlayoutRemoteManagerClient_QaeStateUpdated(state As QaeState) Handles _PlayoutRemoteManagerClient.QaeStateUpdated
        ' Same gates as the other QAE relays; this event passes no sender.
        If Me.ConnectionType = SessionInformation.ConnectionTypeEnum.Relay AndAlso Me.ReturnQAEEvents Then
            Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()
            If hubContext IsNot Nothing Then
                Try
                    hubContext.Clients.Client(Me.SessionId).PlayoutRemoteQaeStateUpdate(state)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub _PlayoutRemoteManagerClient_LogItemChangedEvent(sender As Object, reference As Integer, changeType As ILog.ItemChangeTypeEnum, jsonValue As String) Handles _PlayoutRemoteManagerClient.LogItemChangedEvent
        ' Log item changes from the remote playout system pass through as reference, change type
        ' and JSON text, with no ReturnQAEEvents gate.
        If Me.ConnectionType = SessionInformation.ConnectionTypeEnum.Relay Then
            Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()
            If hubContext IsNot Nothing Then
                Try
                    hubContext.Clients.Client(Me.SessionId).PlayoutRemoteLogItemChanged(reference, changeType, jsonValue)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub _PlayoutRemoteMediaEngine_MediaPlayerActionNotificationEvent(playerReference As Integer, e As MediaPlayerState.PlayerEventArgs) Handles _PlayoutRemoteMediaEngine.MediaPlayerActionNotificationEvent
        ' Media engine events come from _PlayoutRemoteMediaEngine, which the client setter and the
        ' state-change handler keep pointing at the current client's MediaEngineRemote.
        If Me.ConnectionType = SessionInformation.ConnectionTypeEnum.Relay Then
            Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()
            If hubContext IsNot Nothing Then
                Try
                    hubContext.Clients.Client(Me.SessionId).PlayoutRemoteMediaPlayerAction(playerReference, e)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub _PlayoutRemoteMediaEngine_MediaPlayerPreviewActionNotificationEvent(playerReference As Integer, e As MediaPlayerState.PlayerEventArgs) Handles _PlayoutRemoteMediaEngine.MediaPlayerPreviewActionNotificationEvent
        ' Preview player actions are relayed through a separate client method so the client can
        ' tell them apart from main player actions.
        If Me.ConnectionType = SessionInformation.ConnectionTypeEnum.Relay Then
            Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()
            If hubContext IsNot Nothing Then
                Try
                    hubContext.Clients.Client(Me.SessionId).PlayoutRemoteMediaPlayerPreviewAction(playerReference, e)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub


    Private Sub _PlayoutRemoteMediaEngine_MediaPlayerItemCuedEvent(playerReference As Integer, e As ItemCuedEventArgs) Handles _PlayoutRemoteMediaEngine.MediaPlayerItemCuedEvent
        If Me.ConnectionType = SessionInformation.ConnectionTypeEnum.Relay Then
            Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()
            If hubContext IsNot Nothing Then
                Try
                    hubContext.Clients.Client(Me.SessionId).PlayoutRemoteMediaPlayerItemCued(playerReference, e)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub _PlayoutRemoteMediaEngine_MediaPlayerMediaItemChangedEvent(playerReference As Integer, changedMediaItem As MediaItem) Handles _PlayoutRemoteMediaEngine.MediaPlayerMediaItemChangedEvent
        If Me.ConnectionType = SessionInformation.ConnectionTypeEnum.Relay Then
            Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()
            If hubContext IsNot Nothing Then
                Try
                    hubContext.Clients.Client(Me.SessionId).PlayoutRemoteMediaPlayerMediaItemChanged(playerReference, changedMediaItem)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub _PlayoutRemoteMediaEngine_MediaPlayerPositionLevelsChangedNotificationEvent(playerReference As Integer, e As PositionLevelChangedEventArgs) Handles _PlayoutRemoteMediaEngine.MediaPlayerPositionLevelsChangedEvent
        If Me.ConnectionType = SessionInformation.ConnectionTypeEnum.Relay Then
            Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()
            If hubContext IsNot Nothing Then
                Try
                    hubContext.Clients.Client(Me.SessionId).PlayoutRemoteMediaPlayerPositionLevelsChanged(playerReference, e)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub _PlayoutRemoteMediaEngine_MediaPlayerCurrentVolumeChangedEvent(playerReference As Integer, newVolume As Single) Handles _PlayoutRemoteMediaEngine.MediaPlayerCurrentVolumeChangedEvent
        ' Volume changes pass the player reference and the new level unchanged.
        If Me.ConnectionType = SessionInformation.ConnectionTypeEnum.Relay Then
            Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()
            If hubContext IsNot Nothing Then
                Try
                    hubContext.Clients.Client(Me.SessionId).PlayoutRemoteMediaPlayerCurrentVolumeChanged(playerReference, newVolume)
                Catch ex As Exception
                End Try
            End If
        End If

    End Sub

    Private Sub _PlayoutRemoteMediaEngine_MediaPlayerDefaultVolumeChangedEvent(playerReference As Integer, newVolume As Single) Handles _PlayoutRemoteMediaEngine.MediaPlayerDefaultVolumeChangedEvent
        If Me.ConnectionType = SessionInformation.ConnectionTypeEnum.Relay Then
            Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()
            If hubContext IsNot Nothing Then
                Try
                    hubContext.Clients.Client(Me.SessionId).PlayoutRemoteMediaPlayerDefaultVolumeChanged(playerReference, newVolume)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub _PlayoutRemoteManagerClient_SmartInformationReceived(sender As PlayoutManagerClient, info As SmartInfo.SmartInfoItem) Handles _PlayoutRemoteManagerClient.SmartInformationReceived
        ' The three smart information relays forward the current item, traffic and weather through
        ' separate client methods.
        If Me.ConnectionType = SessionInformation.ConnectionTypeEnum.Relay Then
            Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()
            If hubContext IsNot Nothing Then
                Try
                    hubContext.Clients.Client(Me.SessionId).PlayoutRemoteSmartInfoCurrentItemUpdate(info)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub _PlayoutRemoteManagerClient_SmartInformationTrafficReceived(sender As PlayoutManagerClient, info As SmartInfo.Traffic.TrafficReport) Handles _PlayoutRemoteManagerClient.SmartInformationTrafficReceived
        If Me.ConnectionType = SessionInformation.ConnectionTypeEnum.Relay Then
            Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()
            If hubContext IsNot Nothing Then
                Try
                    hubContext.Clients.Client(Me.SessionId).PlayoutRemoteSmartInfoTrafficUpdate(info)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub _PlayoutRemoteManagerClient_SmartInformationWeatherReceived(sender As PlayoutManagerClient, info As SmartInfo.Weather.WeatherReport) Handles _PlayoutRemoteManagerClient.SmartInformationWeatherReceived
        If Me.ConnectionType = SessionInformation.ConnectionTypeEnum.Relay Then
            Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()
            If hubContext IsNot Nothing Then
                Try
                    hubContext.Clients.Client(Me.SessionId).PlayoutRemoteSmartInfoWeatherUpdate(info)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub _PlayoutRemoteManagerClient_MediaPlayersConfigurationUpdatedEvent(sender As PlayoutManagerClient, updatedStationId As Integer) Handles _PlayoutRemoteManagerClient.MediaPlayersConfigurationUpdatedEvent
        ' Forwards the station id reported by the event, not this connection's StationId.
        If Me.ConnectionType = SessionInformation.ConnectionTypeEnum.Relay Then
            Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()
            If hubContext IsNot Nothing Then
                Try
                    hubContext.Clients.Client(Me.SessionId).PlayoutRemoteMediaPlayersConfigurationUpdated(updatedStationId)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub _PlayoutRemoteManagerClient_CurrentUserChangedEvent(sender As PlayoutManagerClient, user As MyriadUser) Handles _PlayoutRemoteManagerClient.CurrentUserChangedEvent
        If Me.ConnectionType = SessionInformation.ConnectionTypeEnum.Relay Then
            Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()
            If hubContext IsNot Nothing Then
                Try
                    hubContext.Clients.Client(Me.SessionId).PlayoutRemoteCurrentUserChanged(user)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub _PlayoutRemoteManagerClient_ActiveStationChanged(sender As PlayoutManagerClient, station As StationInfo, previousStationInfo As StationInfo) Handles _PlayoutRemoteManagerClient.ActiveStationChanged
        ' A station that is not Nothing is reported as opened; otherwise the previous station's id
        ' is reported as closed, and when both are Nothing nothing is sent.
        If Me.ConnectionType = SessionInformation.ConnectionTypeEnum.Relay Then
            Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()
            If hubContext IsNot Nothing Then
                Try
                    If station IsNot Nothing Then
                        hubContext.Clients.Client(Me.SessionId).PlayoutRemoteStationOpened(station)
                    ElseIf previousStationInfo IsNot Nothing Then
                        hubContext.Clients.Client(Me.SessionId).PlayoutRemoteStationClosed(previousStationInfo.StationId)
                    End If
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub _PlayoutRemoteManagerClient_OnAirStatusChangedEvent(sender As PlayoutManagerClient, newStatus As GaldeLio.MyriadDatabaseCore6.OnAirControl.StatusEnum?) Handles _PlayoutRemoteManagerClient.OnAirStatusChangedEvent
        ' The status is nullable and is passed on as is, including Nothing.
        If Me.ConnectionType = SessionInformation.ConnectionTypeEnum.Relay Then
            Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()
            If hubContext IsNot Nothing Then
                Try
                    hubContext.Clients.Client(Me.SessionId).PlayoutRemoteOnAirStatusChanged(newStatus)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub _PlayoutRemoteManagerClient_SplitPlayerBreakNotificationReceived(sender As PlayoutManagerClient, e As SplitBreakNotificationEventArgs) Handles _PlayoutRemoteManagerClient.SplitPlayerBreakNotificationReceived
        If Me.ConnectionType = SessionInformation.ConnectionTypeEnum.Relay Then
            Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()
            If hubContext IsNot Nothing Then
                Try
                    ' Sends this connection's StationId alongside the event arguments rather than
                    ' a station taken from the event.
                    hubContext.Clients.Client(Me.SessionId).PlayoutRemoteSplitPlayerSplitBreakNotification(Me.StationId, e)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' The metric is sent even when no news database was open, under the same OpenedNewsDatabase
    ''' label that OpenNewsDatabase uses. Any failure is rethrown wrapped in RemoteException.
    ''' </summary>
    Public Sub CloseNewsDatabase()
        Try
            If MyriadNewsDatabase IsNot Nothing Then
                Me.AddToLog(MyriadDatabaseCore6.My.Resources.RemoteResources.ClosingNewsDatabaseText, level:=RemoteLogging.LoggingLevelEnum.Informational)
                MyriadNewsDatabase.CloseDatabase()
                MyriadNewsDatabase = Nothing
            End If
            RemoteEditEngine.Current.SendCurrentConnectionCountToMetrics("OpenedNewsDatabase")
        Catch ex As Exception
            Throw New RemoteException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Any news database already open is closed first, then the legacy or current implementation is
    ''' chosen from the server settings and given the user and main database. An empty name throws
    ''' ArgumentException, which the Catch turns into a failed result like any other exception, and
    ''' a Nothing result from OpenDatabaseAsync becomes False.
    ''' </summary>
    Friend Async Function OpenNewsDatabase(dbName As String) As Task(Of BooleanResult)
        Try
            If String.IsNullOrWhiteSpace(dbName) Then
                Throw New ArgumentException(MyriadDatabaseCore6.My.Resources.RemoteResources.DatabaseNameNotSpecifiedText)
            End If

            Me.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.OpeningDatabaseItemText, dbName), level:=RemoteLogging.LoggingLevelEnum.Informational)

            If MyriadNewsDatabase IsNot Nothing Then
                MyriadNewsDatabase.CloseDatabase()
                MyriadNewsDatabase = Nothing
            End If

            Dim openResult As BooleanResult
            Dim newNewsDatabase As MyriadNewsDatabaseCore6.Database.NewsDatabase
            If My.Application.RemoteEditServerSettings.IsLegacyNewsSEDatabase Then
                MyriadNewsDatabase = New MyriadNewsDatabaseCore6.LegacyMyriad4.MyriadNewsDatabase4(My.Application.SharedSettings.FileLocations) With {.CurrentUser = MyriadUser, .MyriadDatabase = MyriadDatabase}
            Else
                newNewsDatabase = New MyriadNewsDatabaseCore6.Database.NewsDatabase(CType(Nothing, MediaEngineSettings), My.Application.SharedSettings.FileLocations) With {.CurrentUser = MyriadUser, .MyriadDatabase = MyriadDatabase, .SharedSettings = My.Application.SharedSettings}
                MyriadNewsDatabase = newNewsDatabase
            End If

            openResult = Await MyriadNewsDatabase.OpenDatabaseAsync(dbName, My.Application.SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, NewsApplicationTypeEnum.RemoteEditServer, True)
            If openResult Is Nothing Then Return New BooleanResult(False)

            ' The connection count metric is sent only after a successful open.
            If openResult.Result Then
                RemoteEditEngine.Current.SendCurrentConnectionCountToMetrics("OpenedNewsDatabase")
            End If
            Return openResult
        Catch ex As Exception
            Return New BooleanResult(False, ex)
        End Try
    End Function

    Private _MyriadNewsDatabase As INewsDatabase
    Public Property MyriadNewsDatabase As INewsDatabase
        Get
            Return _MyriadNewsDatabase
        End Get
        Set(value As INewsDatabase)
            ' A Nothing current value always counts as a change, so clearing an already cleared
            ' database still raises PropertyChanged.
            If _MyriadNewsDatabase Is Nothing OrElse Not _MyriadNewsDatabase.Equals(value) Then
                _MyriadNewsDatabase = value
                NotifyPropertyChanged("MyriadNewsDatabase")
            End If
        End Set
    End Property

    Friend LastStationAttributesWrittenStationId As Integer
    Friend LastStationAttributesWrittenDateUtc As Date

    'Quick fix of an optimisation to avoid repeatedly and repeatedly sending all users back to the client when people keep trying to refresh the users when there aren't any more to update
    Friend AllNewsUsers As List(Of Core.News.INewsSr.MyriadNewsUserInfo)
    Friend AllNewsUsersCacheExpiresUtc As Date?

#End Region
End Class
