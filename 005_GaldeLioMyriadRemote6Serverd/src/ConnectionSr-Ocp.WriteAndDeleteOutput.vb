' Handles two hub calls from a remote client: one writes OCP output settings for a station, the
' other deletes an OCP output. Each call finds the caller's remote connection from the SignalR
' connection id and refreshes its last-message time. It then checks the station, the output
' reference, OCP management rights and login, and returns a failed result with a message at the
' first check that fails. After a successful storage call, if a messaging provider is configured,
' an Output settings-changed message is published to the MyriadRES5 topic. Exceptions are caught
' and turned into failed results rather than thrown.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Messaging
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadDatabaseCore6.OCP.Storage
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports System.Drawing
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports Myr_SourceTypeEnum = GaldeLio.MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum
Imports Microsoft.VisualBasic
Imports System

Partial Public Class ConnectionSr
  Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)

#Region " OCP Output Management "

#Region " Write "

  ''' <summary>
  ''' On success the result holds the value returned by WriteOutputSettingsAsync. A rejected check
  ''' returns 0 with a message.
  ''' </summary>
  Public Async Function WriteOCPOutputSettingsWithParams(stationId As Integer, reference As Integer, outputType As OutputTypeEnum, settings As Object, params As WriteOcpOutputParams) As Task(Of IntegerResult) Implements IOcpSr.WriteOCPOutputSettingsWithParams

    Try
      Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      remoteConnection.UpdateMessageReceivedDate()

      ' A negative stationId means the connection's current station. For example, -1 on a
      ' connection set to station 3 writes to station 3. If the connection has no station (still
      ' negative), the next line rejects the call.
      If stationId < 0 Then stationId = remoteConnection.StationId
      If stationId < 0 Then Return New IntegerResult(0, DatabaseResources.NoStationSelectedText)
      ' Zero passes this check here, whereas DeleteOCPOutput requires a reference above zero.
      If reference < 0 Then Return New IntegerResult(0, PlayoutStringResources.InvalidOutputReferenceText)
      If Not remoteConnection.CanRemoteManageOcp Then Return New IntegerResult(0, RESStringResources.StationNotEnabledForRemoteOCPManagementText)
      ' A null MyriadUser gives Nothing through ?. and so counts as not logged in.
      If remoteConnection.DirectoryDatabase Is Nothing OrElse CType(remoteConnection.MyriadUser, Directory6.Contact)?.DirectoryPermissions Is Nothing Then Return New IntegerResult(0, GeneralResources.NotLoggedInText)

      Try
        Dim result = Await remoteConnection.MyriadDatabase.OcpStorage.WriteOutputSettingsAsync(stationId, outputType, settings, params)

        Dim outputResult As New IntegerResult(result)

        ' Publishing happens only after the write has finished. A publish exception is caught
        ' below, so the call can report failure even though the settings were already stored.
        If RemoteEditEngine.Current.AzureMessagingProvider IsNot Nothing Then

          Dim topic As New TopicStructure(TopicStructure.TopicEnum.MyriadRES5)
          ' The storage result is sent as SettingsReference, so receivers learn which output
          ' changed.
          Dim topicMessage As New SettingsChangedMessage With {
            .SettingsType = SettingsChangedMessage.SettingsTypeEnum.Output,
            .SettingsReference = outputResult.Result
          }
          Await RemoteEditEngine.Current.AzureMessagingProvider.SendTopicMessageAsync(topic, topicMessage)

        End If

        Return outputResult
      Catch ex As Exception

        ' Storage and publish failures are logged on this connection at Minimum level, with the
        ' exception text formatted into the resource message.
        remoteConnection.AddToLog(String.Format(PlayoutStringResources.FailedToWriteOCPOutputSettingsValueText, ex), Myr_SourceTypeEnum.RemoteConnection, LoggingLevelEnum.Minimum)

        Return New IntegerResult(0, ex)

      End Try
    Catch ex As Exception

      ' Reached when the failure happens before the inner Try, such as in the connection lookup or
      ' a check. No remoteConnection is available for logging, so the error goes to Report
      ' instead.
      Report(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True)

      Return New IntegerResult(0, ex)

    End Try

  End Function

#End Region

#Region " Delete "

  Public Async Function DeleteOCPOutput(reference As Integer) As Task(Of BooleanResult) Implements IOcpSr.DeleteOCPOutput

    Try

      Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      remoteConnection.UpdateMessageReceivedDate()

      ' Delete always uses the connection's own station and takes no stationId argument.
      If remoteConnection.StationId < 0 Then Return New BooleanResult(False, DatabaseResources.NoStationSelectedText)
      If reference <= 0 Then Return New BooleanResult(False, PlayoutStringResources.InvalidOutputReferenceText)
      If Not remoteConnection.CanRemoteManageOcp Then Return New BooleanResult(False, RESStringResources.StationNotEnabledForRemoteOCPManagementText)
      If remoteConnection.DirectoryDatabase Is Nothing OrElse CType(remoteConnection.MyriadUser, Directory6.Contact)?.DirectoryPermissions Is Nothing Then Return New BooleanResult(False, GeneralResources.NotLoggedInText)

      Try
        Await remoteConnection.MyriadDatabase.OcpStorage.DeleteOutputAsync(reference)

        If RemoteEditEngine.Current.AzureMessagingProvider IsNot Nothing Then

          Dim topic As New TopicStructure(TopicStructure.TopicEnum.MyriadRES5)
          ' No SettingsReference is set, so receivers get only the Output type.
          Dim topicMessage As New SettingsChangedMessage With {
            .SettingsType = SettingsChangedMessage.SettingsTypeEnum.Output
          }
          Await RemoteEditEngine.Current.AzureMessagingProvider.SendTopicMessageAsync(topic, topicMessage)

        End If

        ' True is returned only after the delete, and any publish, completed without an exception.
        Return New BooleanResult(True)

      Catch ex As Exception

        remoteConnection.AddToLog(String.Format(PlayoutStringResources.FailedToDeleteOCPOutputValueText, ex), Myr_SourceTypeEnum.RemoteConnection, LoggingLevelEnum.Minimum)

        Return New BooleanResult(False, ex)

      End Try
    Catch ex As Exception

      Report(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True)

      Return New BooleanResult(False, ex)

    End Try

  End Function

#End Region

#End Region

End Class
