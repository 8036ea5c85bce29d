' Handles two remote requests for importer groups: clearing a group's list of downloaded audio,
' and deleting a group. Both run the same sequence. They reject a non-positive reference, resolve
' the caller's connection from the session id, and check station, feature, login and permission in
' that order. They then read the group, run the storage operation and, on success, broadcast a
' settings-changed message on the Settings topic when a messaging provider exists. Failures come
' back as a false BooleanResult rather than an exception.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.ImporterGroups
Imports GaldeLio.MyriadDatabaseCore6.Messaging
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core

Partial Public Class ConnectionSr

#Region "IImporterGroupsSr Implementation"

    ''' <summary>
    ''' The BooleanResult from ClearDownloadedAudioListAsync is returned as it stands, so its
    ''' message reaches the caller unchanged.
    ''' </summary>
    Public Async Function ClearImporterGroupDownloadedAudioList(ByVal groupReference As Object) As Task(Of BooleanResult) Implements IImporterGroupsSr.ClearImporterGroupDownloadedAudioList
        Debug.EnterMethod()

        ' A reference of zero or below is refused before any connection lookup. ExitMethod is
        ' called here because this return sits outside the Try whose Finally would otherwise close
        ' the debug scope.
        If groupReference <= 0 Then
            Debug.ExitMethod("No GroupReference supplied")
            Return New BooleanResult(False, PlayoutStringResources.GroupReferenceWasNotSuppliedText)
        End If

        Try

            ' Any exception from this point onward, including a failed lookup, is caught by the
            ' outer Catch and reported as a connection error.
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            ' The activity date is refreshed before the checks, so rejected requests still count
            ' as traffic on this connection.
            connection.UpdateMessageReceivedDate()

            ' The checks run in a fixed order, and the first one that fails decides the message.
            ' For example, a StationId of -1 returns the no-station text even if the user also
            ' lacks permissions.
            If connection.StationId < 0 Then
                Debug.Append(DatabaseResources.NoStationSelectedText)
                Return New BooleanResult(False, DatabaseResources.NoStationSelectedText)
            End If

            If connection.CanRemoteManageImporterGroups = False Then
                Debug.Append("Does not have CanRemoteManageImporterGroups feature")
                Return New BooleanResult(False, My.Resources.RESStringResources.StationNotEnabledForRemoteImporterGroupManagementText)
            End If

            ' When MyriadUser is Nothing, the null-conditional makes the expression Nothing, so
            ' this branch returns. That is what lets the next check dereference MyriadUser
            ' directly.
            If (connection.DirectoryDatabase Is Nothing) OrElse (connection.MyriadUser?.DirectoryPermissions Is Nothing) Then
                Debug.Append("Not logged in")
                Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotLoggedInText)
            End If

            If connection.MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings = False Then
                Debug.Append("Doesn't have CanEditDatabaseSettings permissions")
                Return New BooleanResult(False, PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText)
            End If

            ' Reading the group confirms it exists and supplies GroupName for the log entries
            ' below.
            Dim group As ImporterGroup = Await connection.MyriadDatabase.ImporterGroupStorage.ReadImporterGroupAsync(CInt(groupReference), False, True)
            If group Is Nothing Then
                Debug.Append("ImporterGroup could not be found")
                Return New BooleanResult(False, PlayoutStringResources.ImporterGroupCouldNotBeFoundToHaveDownloadedAudioListClearedText)
            End If

            connection.AddToLog(String.Format(PlayoutStringResources.ClearingTheListOfPreviouslyDownloadedItemsForImporterGroupValueText, group.GroupName))
            ' The inner Try separates failures of the storage or broadcast step, which are logged
            ' with the group name, from earlier failures handled by the outer Catch.
            Try
                Dim result As BooleanResult = Await connection.MyriadDatabase.ImporterGroupStorage.ClearDownloadedAudioListAsync(CInt(groupReference))
                ' Other editors are notified only when the clear succeeded and a messaging
                ' provider is configured. Otherwise the result is returned with no broadcast.
                If IsSuccess(result) AndAlso RemoteEditEngine.Current.AzureMessagingProvider IsNot Nothing Then
                    Dim topic As New TopicStructure(TopicStructure.TopicEnum.Settings)
                    Dim message As New SettingsChangedMessage() With {
                        .SettingsType = SettingsChangedMessage.SettingsTypeEnum.ImporterGroup,
                        .SettingsReferenceString = CStr(groupReference)
                    }

                    ' If sending throws, the inner Catch returns False even though the list has
                    ' already been cleared.
                    Await RemoteEditEngine.Current.AzureMessagingProvider.SendTopicMessageAsync(topic, message)
                End If
                Return result

            Catch ex As Exception
                connection.AddToLog(String.Format(PlayoutStringResources.FailedToClearDownloadedItemsListForImporterGroupValueText, group.GroupName, ex.ToString))
                Return New BooleanResult(False, ex)
            End Try

        Catch ex As Exception
            Debug.ReportError(RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New BooleanResult(False, ex)
        Finally
            ' This runs for every path inside the outer Try, including the early returns from the
            ' checks.
            Debug.ExitMethod()
        End Try
    End Function

    ''' <summary>
    ''' This mirrors the clear operation but takes an Integer reference and uses delete-specific
    ''' messages. The storage call returns a plain Boolean, which is wrapped in a BooleanResult.
    ''' </summary>
    Public Async Function DeleteImporterGroup(ByVal groupReference As Integer) As Task(Of BooleanResult) Implements IImporterGroupsSr.DeleteImporterGroup
        Debug.EnterMethod()

        If groupReference <= 0 Then
            Debug.ExitMethod("No GroupReference supplied")
            Return New BooleanResult(False, PlayoutStringResources.GroupReferenceWasNotSuppliedText)
        End If

        Try

            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            If connection.StationId < 0 Then
                Debug.Append(DatabaseResources.NoStationSelectedText)
                Return New BooleanResult(False, DatabaseResources.NoStationSelectedText)
            End If

            If connection.CanRemoteManageImporterGroups = False Then
                Debug.Append("Does not have CanRemoteManageImporterGroups feature")
                Return New BooleanResult(False, My.Resources.RESStringResources.StationNotEnabledForRemoteImporterGroupManagementText)
            End If

            If (connection.DirectoryDatabase Is Nothing) OrElse (connection.MyriadUser?.DirectoryPermissions Is Nothing) Then
                Debug.Append("Not logged in")
                Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotLoggedInText)
            End If

            If connection.MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings = False Then
                Debug.Append("Doesn't have CanEditDatabaseSettings permissions")
                Return New BooleanResult(False, PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText)
            End If

            ' The group is read first so that a missing group gets its own message and the name is
            ' available for logging.
            Dim group As ImporterGroup = Await connection.MyriadDatabase.ImporterGroupStorage.ReadImporterGroupAsync(groupReference, False, True)
            If group Is Nothing Then
                Debug.Append("ImporterGroup could not be found")
                Return New BooleanResult(False, PlayoutStringResources.ImporterGroupCouldNotBeFoundToBeDeletedText)
            End If

            connection.AddToLog(String.Format(My.Resources.ImporterGroupResources.DeletingImporterGroupValueText, group.GroupName))
            Try
                Dim result As Boolean = Await connection.MyriadDatabase.ImporterGroupStorage.DeleteImporterGroupAsync(groupReference, True)
                ' The broadcast carries the deleted group's reference as a string, so listeners
                ' can drop their copy of that group.
                If result AndAlso RemoteEditEngine.Current.AzureMessagingProvider IsNot Nothing Then
                    Dim topic As New TopicStructure(TopicStructure.TopicEnum.Settings)
                    Dim message As New SettingsChangedMessage() With {
                            .SettingsType = SettingsChangedMessage.SettingsTypeEnum.ImporterGroup,
                            .SettingsReferenceString = CStr(groupReference)
                        }

                    Await RemoteEditEngine.Current.AzureMessagingProvider.SendTopicMessageAsync(topic, message)
                End If
                ' A False from storage becomes a BooleanResult with no explanatory message, unlike
                ' the clear operation, which passes the storage result through.
                Return New BooleanResult(result)
            Catch ex As Exception
                ' An exception from the delete or from sending the broadcast ends up here and is
                ' recorded in the connection log with the group name.
                connection.AddToLog(String.Format(PlayoutStringResources.FailedToDeleteImporterGroupValueText, group.GroupName, ex.ToString))
                Return New BooleanResult(False, ex)
            End Try

        Catch ex As Exception
            ' Failures before the inner Try, such as the connection lookup or the group read, are
            ' reported under the connection-error text.
            Debug.ReportError(RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New BooleanResult(False, ex)
        Finally
            Debug.ExitMethod()
        End Try
    End Function

#End Region

End Class
