' Serves station data to remote clients over SignalR: one method returns a station's enabler code
' information and the other returns the attribute types. Each method finds the caller's remote
' connection from the SignalR connection id, refreshes its last-message time, reads from that
' connection's database and wraps the value in an ObjectResult. If anything throws, the error is
' reported and the exception comes back inside the result, not to the client as a fault. The
' partial class declaration here also sets the SignalR hub base with its callback interface and
' lists the service interfaces the class implements.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core

Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of GaldeLio.MyriadRemote6.Core.ICallbackSr)
    Implements GaldeLio.MyriadRemote6.Core.IVoiceTracksSr, GaldeLio.MyriadPlayoutCore6.ICredentialsSr, GaldeLio.MyriadRemote6.Core.IDatabaseSr, GaldeLio.MyriadRemote6.Core.IFavouritesSr, GaldeLio.MyriadRemote6.Core.News.INewsSr, GaldeLio.MyriadNewsDatabaseCore6.INewsSr6, GaldeLio.MyriadRemote6.Core.IOcpSr, GaldeLio.MyriadRemote6.Core.IPlayHistorySr, GaldeLio.MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager, GaldeLio.MyriadRemote6.Core.IReportsSr, GaldeLio.MyriadRemote6.Core.IAnalysisSr, GaldeLio.MyriadRemote6.Core.ISessionSr, GaldeLio.MyriadPlayoutCore6.IStationSr, GaldeLio.MyriadRemote6.Core.MyriadTasks.ITasksSr, GaldeLio.MyriadRemote6.Core.IConnectionSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.IDirectorySr, GaldeLio.MyriadRemote6.Core.IImporterGroupsSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.ILogSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.IMediaSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.IScheduleSr, GaldeLio.MyriadRemote6.Core.ISecuritySr

    ''' <summary>
    ''' Besides returning the enabler, this changes the features enabled on the shared
    ''' RemoteEditEngine.Current instance, so the method has a side effect beyond the calling
    ''' connection.
    ''' </summary>
    Public Async Function ReadStationEnablerCodeInfo(stationId As Integer) As Threading.Tasks.Task(Of Common6.ObjectResult(Of Stations.StationEnablerCodeInfo)) Implements IStationSr.ReadStationEnablerCodeInfo
        Try
            Dim remote = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remote.UpdateMessageReceivedDate()
            Dim enabler = Await remote.MyriadDatabase.ReadStationEnablerCodeAsync(stationId, False, False, True)
            If enabler IsNot Nothing Then
                ' The enabler is applied to the engine's current EnabledFeatures collection.
                RemoteEditEngine.Current.UpdateEnabledFeaturesWithEnabler(enabler, RemoteEditEngine.Current.EnabledFeatures)
            End If
            ' A Nothing enabler is still wrapped and returned as a result, not turned into a
            ' failure.
            Return New Common6.ObjectResult(Of Stations.StationEnablerCodeInfo)(enabler)

        Catch ex As Exception
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New Common6.ObjectResult(Of Stations.StationEnablerCodeInfo)(ex)
        End Try
    End Function

    Public Async Function ReadAttributeTypesAsync() As Threading.Tasks.Task(Of Common6.ObjectResult(Of List(Of AttributeTypeInfo))) Implements IStationSr.ReadAttributeTypesAsync
        Try
            Dim remote = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remote.UpdateMessageReceivedDate()
            remote.AddToLog(My.Resources.PlayoutStringResources.ReadingAttributeTypesText, AppLogItemStruct.SourceTypeEnum.RemoteClient, RemoteLogging.LoggingLevelEnum.Information)

            Dim types As List(Of AttributeTypeInfo) = Await remote.MyriadDatabase.ReadAttributeTypesAsync()

            ' Clients that can't handle multiple attributes get only the ContentGroups and Other
            ' types. For example, if the database returns one of each of those plus one of another
            ' kind, such a client receives two. A Nothing or empty list is passed through without
            ' filtering.
            If types IsNot Nothing AndAlso types.Count > 0 AndAlso remote.ClientSupportsMultipleAttributes = False Then
                types = types.Where(Function(typeInfo) typeInfo.AttributeType = AttributeTypeInfo.AttributesTypeEnum.ContentGroups OrElse typeInfo.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Other).ToList

            End If

            Return New ObjectResult(Of List(Of AttributeTypeInfo))(types)

        Catch ex As Exception
            ' This covers a failed session lookup, since a Nothing connection throws at its first
            ' member access.
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of List(Of AttributeTypeInfo))(ex)
        End Try
    End Function

End Class
