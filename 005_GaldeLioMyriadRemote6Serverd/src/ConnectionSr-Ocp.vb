' Serves news template discovery and remote reading and writing of OCP station settings, as part
' of a SignalR hub that handles calls from client connections. Both template readers lazily go
' through the top-level XML files of a folder and yield only those that parse into template info,
' tagging each as installed or existing. The two OCP methods share one pattern: look up the
' caller's connection by its hub connection id, stamp its activity, resolve the station, then
' check remote OCP rights and login before touching storage. Storage failures are logged on the
' connection, earlier failures go to the debug error reporter, and both come back as an error
' result rather than a thrown exception.
Imports GaldeLio.MyriadCore6.MyriadCoreServer
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Messaging
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.AppLogItemStruct
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports GaldeLio.PlayoutEngine
Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Compression
Imports GaldeLio.Common6
Imports Microsoft.AspNet.SignalR


Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IVoiceTracksSr,
               ICredentialsSr, IDatabaseSr, IDirectorySr, IImporterGroupsSr, IFavouritesSr, News.INewsSr, INewsSr6, IOcpSr, IPlayHistorySr, IPlayoutManager, IReportsSr, IAnalysisSr,
               ISessionSr, IStationSr, MyriadTasks.ITasksSr, IConnectionSr, ILogSr, IMediaSr, IScheduleSr, ISecuritySr

#Region "News templates"

    ''' <summary>
    ''' Being an iterator, the folder is only read when the caller walks the result, so a missing
    ''' path throws then and not when this is called. Files for which GetTemplateInfoFromFile gives
    ''' Nothing are skipped silently.
    ''' </summary>
    Private Iterator Function ReadInstalledNewsTemplates(path As String) As IEnumerable(Of SourceTemplateInfo)
        For Each TemplateFile In Directory.EnumerateFiles(path, "*.xml", SearchOption.TopDirectoryOnly)
            Dim Template As SourceTemplateInfo = GetTemplateInfoFromFile(TemplateFile, Nothing, NewsTemplateLocationTypeEnum.Installed)
            If Template IsNot Nothing Then
                Yield Template
            End If
        Next
    End Function

    ''' <summary>
    ''' Same as ReadInstalledNewsTemplates except each result is marked as an existing template;
    ''' subfolders are not searched.
    ''' </summary>
    Private Iterator Function ReadExistingNewsTemplates(path As String) As IEnumerable(Of SourceTemplateInfo)
        For Each TemplateFile In Directory.EnumerateFiles(path, "*.xml", SearchOption.TopDirectoryOnly)
            Dim Template As SourceTemplateInfo = GetTemplateInfoFromFile(TemplateFile, Nothing, NewsTemplateLocationTypeEnum.Existing)
            If Template IsNot Nothing Then
                Yield Template
            End If
        Next
    End Function

#End Region

#Region "OCP"

    ''' <summary>
    ''' Returns the stored OCP settings for a station with the Bluesky password removed, or an
    ''' ObjectResult carrying a message or exception when a check or the read fails.
    ''' </summary>
    Public Async Function ReadOCPStationSettings(stationId As Integer) As Task(Of ObjectResult(Of OCPStationSettings)) Implements IOcpSr.ReadOCPStationSettings
        Try

            'Mark the time this connection last was active
            Dim RemoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            RemoteConnection.UpdateMessageReceivedDate()

            'Use passed in station id or station associated with this workstation
            If stationId < 0 Then stationId = RemoteConnection.StationId

            'Station must be set
            If stationId < 0 Then
                ' A negative id means the caller wants its own station; if the connection's
                ' station is negative too, there is no station to read.
                Return New ObjectResult(Of OCPStationSettings)(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText)
            End If

            ' Rights are checked before login, so a connection without remote OCP rights gets this
            ' message even when not logged in.
            If Not RemoteConnection.CanRemoteManageOcp Then
                Return New ObjectResult(Of OCPStationSettings)(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.StationNotEnabledForRemoteOCPManagementText)
            End If

            'Check if this connection is logged in or not
            If RemoteConnection.DirectoryDatabase Is Nothing OrElse RemoteConnection.MyriadUser?.DirectoryPermissions Is Nothing Then
                ' Counting as logged in needs both the directory database and the user's directory
                ' permissions.
                Return New ObjectResult(Of OCPStationSettings)(Nothing, Localisation.My.Resources.GeneralResources.NotLoggedInText)
            End If

            Try
                Dim Settings = Await RemoteConnection.MyriadDatabase.OcpStorage.ReadStationSettingsAsync(stationId)
                If Settings IsNot Nothing Then
                    ' Cleared so the password is not sent to the client; this is why
                    ' WriteOCPStationSettings has to restore it from storage before writing.
                    Settings.BlueskyPassword = Nothing
                End If

                ' A station with no stored settings yields a result holding Nothing rather than an
                ' error message.
                Return New ObjectResult(Of OCPStationSettings)(Settings)
            Catch ex As Exception
                RemoteConnection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.FailedToReadOCPStationSettingsValueText, ex.ToString()),
                                          AppLogItemStruct.SourceTypeEnum.Comms, LoggingLevelEnum.Normal)

                Return New ObjectResult(Of OCPStationSettings)(ex)
            End Try
        Catch ex As Exception
            ' Reached for failures outside the storage calls, such as in the connection lookup, so
            ' the error is reported without a connection.
            ___BRDebug.ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of OCPStationSettings)(ex)
        End Try
    End Function

    ''' <summary>
    ''' Saves client-sent settings for a station while keeping the stored Bluesky password, and
    ''' announces the change when a messaging provider is configured.
    ''' </summary>
    Public Async Function WriteOCPStationSettings(stationId As Integer, settings As OCPStationSettings) As Task(Of BooleanResult) Implements IOcpSr.WriteOCPStationSettings
        Try

            'Mark the time this connection last was active
            Dim RemoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            RemoteConnection.UpdateMessageReceivedDate()

            'Use passed in station id or station associated with this workstation
            If stationId < 0 Then stationId = RemoteConnection.StationId

            'Station must be set
            If stationId < 0 Then
                Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText)
            End If

            'Must specify settings
            If settings Is Nothing Then
                ' Checked after the station is resolved but before rights and login, so a missing
                ' settings object is reported ahead of those.
                Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoSettingsObjectText)
            End If

            If Not RemoteConnection.CanRemoteManageOcp Then
                Return New BooleanResult(False, MyriadRemote6.Core.My.Resources.RESStringResources.StationNotEnabledForRemoteOCPManagementText)
            End If


            'Check if this connection is logged in or not
            If RemoteConnection.DirectoryDatabase Is Nothing OrElse RemoteConnection.MyriadUser?.DirectoryPermissions Is Nothing Then
                Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotLoggedInText)
            End If

            Try

                'The client does not send the bluesky password so we read first any existing password
                Dim ExistingSettings As OCPStationSettings = Await RemoteConnection.MyriadDatabase.OcpStorage.ReadStationSettingsAsync(stationId)
                If ExistingSettings IsNot Nothing Then
                    ' With no stored settings, the password in the client's object is written as
                    ' sent.
                    settings.BlueskyPassword = ExistingSettings.BlueskyPassword
                End If

                Dim Result = New BooleanResult(Await RemoteConnection.MyriadDatabase.OcpStorage.WriteStationSettingsAsync(stationId, settings, True))

                ' The notice goes out only after a successful write; without a messaging provider
                ' the write still succeeds but no one is told.
                If Result.Result AndAlso RemoteEditEngine.Current.AzureMessagingProvider IsNot Nothing Then
                    Dim Topic As New TopicStructure(TopicStructure.TopicEnum.SettingsChangedMessage)
                    ' The station reference from the client's settings tells receivers which
                    ' station's OCP settings changed.
                    Dim Message As New SettingsChangedMessage() With {
                        .SettingsType = SettingsChangedMessage.SettingsTypeEnum.OCPStation,
                        .SettingsReferenceString = settings.StationReference
                    }

                    ' A send failure lands in the catch below and returns an error even though the
                    ' settings were already written.
                    Await RemoteEditEngine.Current.AzureMessagingProvider.SendTopicMessageAsync(Topic, Message)
                End If

                Return Result
            Catch ex As Exception
                ' Logged on this connection's own log, with the full exception text in the
                ' message.
                RemoteConnection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.FailedToWriteOCPStationSettingsValueText, ex.ToString()),
                                          AppLogItemStruct.SourceTypeEnum.Comms, LoggingLevelEnum.Normal)

                Return New BooleanResult(ex)
            End Try
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(ex)
        End Try
    End Function

#End Region

End Class
