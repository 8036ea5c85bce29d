' Handles a hub call that saves a list of media custom field types for the calling connection. It
' rejects an empty list. It then checks that the connection allows remote administration and that
' its user is logged in with permission to edit database settings. Only then does it pass the list
' to the connection's database. After a successful write it logs the change and, when a messaging
' provider is set, publishes a media settings-changed message. Any exception is reported and
' returned as a failed result.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.MyriadDatabaseCore6.Messaging
Imports GaldeLio.MyriadMediaEngineCore6
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

    Public Async Function WriteMediaCustomFieldTypes(fields As List(Of MediaCustomFieldType)) As Task(Of BooleanResult) Implements IConnectionSr.WriteMediaCustomFieldTypes

        Try

            ' Null and empty lists fail here, before the connection is looked up or its message
            ' date is touched.
            If fields Is Nothing OrElse fields.Count = 0 Then Return New Common6.BooleanResult With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoCustomFieldTypesWereSuppliedText}

            Dim rConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            With rConnection
                ' This runs before the permission checks, so rejected calls still update the
                ' connection's received date.
                .UpdateMessageReceivedDate()

                If Not .CanRemoteAdminister Then
                    rConnection.AddToLog(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RejectedWriteMediaCustomFieldTypesRemoteAdministrationNotEnabledText)
                    Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.RemoteResources.RemoteAdminFeaturesNotEnabledErrorText)
                End If

                ' A missing user, permission set or general permissions each count as not logged
                ' in, which lets the next check dereference them directly.
                If .MyriadUser?.MyriadPermissions?.General Is Nothing Then Return New BooleanResult With {.FailMessage = Localisation.My.Resources.GeneralResources.NotLoggedInText}

                If Not .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
                    Debug.Print("Doesn't have CanEditDatabaseSettings permissions")
                    Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText)
                End If

                Dim f = Await .MyriadDatabase.WriteMediaCustomFieldTypesAsync(fields)
                ' If f is Nothing, the condition is false, so the log entry and the broadcast are
                ' skipped.
                If f?.Result Then
                    rConnection.AddToLog(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.WrittenMediaCustomFieldTypesText)

                    If RemoteEditEngine.Current.AzureMessagingProvider IsNot Nothing Then
                        Dim topic As New TopicStructure(TopicStructure.TopicEnum.MyriadModuleSettingsChanged)
                        Dim message As New SettingsChangedMessage With {.SettingsType = SettingsChangedMessage.SettingsTypeEnum.Media}
                        Await RemoteEditEngine.Current.AzureMessagingProvider.SendTopicMessageAsync(topic, message)


                    End If
                End If


                Debug.Print($"Result {f?.ToString}")

                ' The database result is returned as it is, whether it is a success, a failure or
                ' Nothing.
                Return f

            End With

        Catch ex As Exception
            ReportError(Nothing, "couldn't find connection", ex)
            Return New BooleanResult(ex)
        End Try

    End Function


End Class
