Imports System.Linq
Imports System.Web.Http
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Notifications
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.Interfaces
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports GaldeLio.MyriadDatabaseCore6.Updates


Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IVoiceTracksSr, ICredentialsSr, IDatabaseSr, IFavouritesSr, News.INewsSr, MyriadNewsDatabaseCore6.INewsSr6, ISessionSr, IStationSr, MyriadTasks.ITasksSr, IConnectionSr, IDirectorySr, IPlayHistorySr, IImporterGroupsSr, ILogSr, IOcpSr, IReportsSr, IMediaSr
    Implements IScheduleSr, IAnalysisSr, MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager, ISecuritySr


#Region "Notification Channel Storage"

    ''' <summary>
    ''' Checks every "$type" in the payload, deserializes the channels, then runs the checks in a
    ''' fixed order: remote admin enabled, logged in, then CanEditDatabaseSettings. Only then does
    ''' it write through the notification storage, and the storage's Boolean becomes the result.
    ''' </summary>
    Public Async Function WriteNotificationChannels(jItems As Newtonsoft.Json.Linq.JArray, replaceAllExisting As Boolean) As Task(Of BooleanResult) Implements IDatabaseSr.WriteNotificationChannels
        Try
            ' The check runs before deserializing. A "$type" that does not resolve to a
            ' ChannelBase type throws here, before TypeNameHandling.Auto would create any object
            ' from it.
            EnsureNotificationChannelTypes(jItems)
            Dim serializer As New JsonSerializer() With {.TypeNameHandling = TypeNameHandling.Auto}
            ' Items that carry a "$type" become that concrete channel type. Items without one
            ' deserialize as ChannelBase.
            Dim items As List(Of ChannelBase) = jItems.ToObject(Of List(Of ChannelBase))(serializer)

            ' An empty array gives an empty list rather than Nothing, so it passes this check and
            ' goes on to the write.
            If items Is Nothing Then
                Return New BooleanResult With {.FailMessage = PlayoutStringResources.NoNotificationChannelsWereSuppliedText}
            End If

            ' The activity date is updated before any check, so rejected calls still count as
            ' activity on this connection.
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With connection
                .UpdateMessageReceivedDate()

                If Not .CanRemoteAdminister Then
                    connection.AddToLog(PlayoutStringResources.RejectedWriteNotificationChannelsRemoteAdminNotEnabledText, AppLogItemStruct.SourceTypeEnum.serrc, RemoteLogging.LoggingLevelEnum.Normal)
                    Return New BooleanResult(False, RemoteResources.RemoteAdminFeaturesNotEnabledErrorText)
                End If

                ' The null-conditional chain treats a connection with no user or no permissions as
                ' not logged in.
                If .MyriadUser?.MyriadPermissions?.General Is Nothing Then
                    Return New BooleanResult With {.FailMessage = Localisation.My.Resources.GeneralResources.NotLoggedInText}
                End If
                If Not .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
                    DebugMode.Append("Doesn't have CanEditDatabaseSettings permissions")
                    Return New BooleanResult(False, PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText)
                End If

                ' replaceAllExisting is passed through unchanged to the storage.
                Dim ok As Boolean = Await .MyriadDatabase.NotificationManager.Storage.WriteChannelsAsync(items, replaceAllExisting, True)

                ' The write result is only logged here. It is returned unchanged either way.
                If ok Then
                    connection.AddToLog(PlayoutStringResources.WrittenNotificationChannelsText, AppLogItemStruct.SourceTypeEnum.serrc, RemoteLogging.LoggingLevelEnum.Normal)
                Else
                    connection.AddToLog(PlayoutStringResources.FailedToWriteNotificationChannelsText, AppLogItemStruct.SourceTypeEnum.serrc, RemoteLogging.LoggingLevelEnum.Normal)
                End If

                DebugMode.Append2("Result {0}", ok.ToString)

                Return New BooleanResult(ok)
            End With

        Catch ex As Exception
            ' Any exception ends here, including a rejected "$type" or a failed session lookup,
            ' and becomes a failed result.
            DebugMode.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New BooleanResult(ex)
        End Try
    End Function

    ''' <summary>
    ''' A Nothing container passes without error.
    ''' </summary>
    Private Shared Sub EnsureNotificationChannelTypes(jItems As JContainer)
        If jItems Is Nothing Then Return
        ' Descendants also reaches nested objects, so a "$type" at any depth is checked. ToList
        ' takes the matches before the loop begins.
        For Each typeProperty As JProperty In jItems.Descendants().OfType(Of JProperty)().Where(Function(p) p.Name = "$type").ToList()
            ' A non-string "$type" value, such as a number or null, gives Nothing and so fails
            ' below.
            Dim typeName As String = If(typeProperty.Value IsNot Nothing AndAlso typeProperty.Value.Type = JTokenType.String, CStr(typeProperty.Value), Nothing)
            ' With throwOnError False, a name that cannot be resolved gives Nothing instead of an
            ' exception.
            Dim boundType As Type = If(String.IsNullOrWhiteSpace(typeName), Nothing, Type.GetType(typeName, False))
            ' IsAssignableFrom accepts ChannelBase itself and any type derived from it.
            If boundType Is Nothing OrElse Not GetType(ChannelBase).IsAssignableFrom(boundType) Then
                Throw New JsonSerializationException(String.Format("Type '{0}' is not a notification channel type.", typeName))
            End If
        Next
    End Sub

#End Region

End Class
