' Handles a remote client's request to replace a station's attributes for one item type and
' attribute type. The method checks its input, then checks remote administration, login and edit
' permission, that the station exists, and that remote features are enabled. It then drops blank
' attributes that no item uses, deletes stored attributes missing from the new list, and writes
' the rest over one shared database connection. Afterwards it triggers attribute reloads and
' records a history event, throttled per station to once every 20 seconds. Exceptions are caught
' and returned as a failed BooleanResult.
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.IConnectionSrCallbacks
Imports GaldeLio.MyriadRemote6.Core.IConnectionSrFunctions
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports GaldeLio.MyriadMediaEngineCore6

Public Partial Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)

#Region "Station Attribute Functions"
    ''' <summary>
    ''' Success is returned only when every check passes and every delete and write succeeds. The
    ''' caller's list is changed in place: entries may be removed and each StationId is overwritten.
    ''' </summary>
    Public Async Function WriteStationAttributes(stationId As Integer, itemType As MediaItemTypes, attributeType As Integer, attributes As List(Of StationAttribute)) As Task(Of BooleanResult) Implements IStationSr.WriteStationAttributes

        Debug.EnterMethod2(DebugMode.Standard, "")

        ' Only a null list is rejected. An empty list passes, and then every stored attribute read
        ' below is deleted, because none of them finds a match.
        If (attributes Is Nothing) Then
            Debug.ExitMethod2(DebugMode.Standard, "No attributes")
            Return New BooleanResult(False, My.Resources.PlayoutStringResources.NoAttributesSuppliedText)
        End If
        ' Station 0 is valid here and takes the separate feature check further down.
        If stationId < 0 Then
            Debug.ExitMethod2(DebugMode.Standard, "Invalid stationId")
            Return New BooleanResult(False, My.Resources.PlayoutStringResources.InvalidStationidSuppliedText)
        End If

        Try

            ' If no connection is returned, the first member access inside the With throws, and
            ' the Catch reports it with the couldn't-find-connection text.
            Dim RemoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With RemoteConnection
                ' The received date is updated before any permission check, so rejected calls
                ' still count as activity.
                .UpdateMessageReceivedDate()
                If .CanRemoteAdminister = False Then
                    RemoteConnection.AddToLog(My.Resources.PlayoutStringResources.RejectedWriteStationSettingsRemoteAdminNotEnabledText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Warning)
                    Return New BooleanResult(False, My.Resources.RemoteResources.RemoteAdminFeaturesNotEnabledErrorText)
                End If
                ' The null-conditional chain covers a missing user, permission set or General
                ' section in a single test.
                If (.MyriadUser?.MyriadPermissions?.General) Is Nothing Then
                    Debug.Append("Not logged in")
                    Return New BooleanResult(False, My.Resources.GeneralResources.NotLoggedInText)
                End If
                If .MyriadUser.MyriadPermissions.General.CanEditStationAttributes = False Then
                    Debug.Append("Doesn't have CanEditStationAttributes permissions")
                    Return New BooleanResult(False, My.Resources.PlayoutStringResources.NoPermissionsToEditStationAttributesText)
                End If

                Dim stationinfo As StationInfo = Await .MyriadDatabase.ReadStationInfoAsync(stationId, True)
                If stationinfo Is Nothing Then
                    Debug.Append($"Station {stationId} does not exist")
                    Return New BooleanResult(False, String.Format(My.Resources.PlayoutStringResources.StationValueDoesNotExistInThisDatabaseText, stationId))
                End If

                ' Station 0 without per-station attributes is checked against all stations: the
                ' write is rejected when the list of feature-enabled stations has no items.
                If stationId = 0 AndAlso RemoteConnection.MyriadDatabase.DatabaseSettings.Media.EnablePerStationAttributes = False Then
                    Dim Results As ObjectResult(Of List(Of StationInfo)) = Await RemoteConnection.MyriadDatabase.ReadAnyFeaturesEnabledStationsAsync
                    If Results?.Result?.HasItems = False Then
                        RemoteConnection.AddToLog(My.Resources.PlayoutStringResources.RejectedWriteStationAttributesRemoteAdminNotEnabledText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Warning)
                        Return New BooleanResult(False, My.Resources.RemoteResources.RemoteAdministrationFeaturesAreNotEnabledForThisStation)
                    End If
                Else
                    ' Any other station needs an enabler code with at least one of AnywherePlus,
                    ' AnywherePro or AnywhereNews set; a missing enabler code is rejected.
                    Dim enabler As Stations.StationEnablerCodeInfo = Await .MyriadDatabase.ReadStationEnablerCodeAsync(stationId)
                    If enabler Is Nothing OrElse Not (enabler.AnywherePlus Or enabler.AnywherePro Or enabler.AnywhereNews) Then
                        RemoteConnection.AddToLog(My.Resources.PlayoutStringResources.RejectedWriteStationAttributesRemoteAdminNotEnabledText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Warning)
                        Return New BooleanResult(False, My.Resources.RemoteResources.RemoteAdministrationFeaturesAreNotEnabledForThisStation)
                    End If
                End If

                .AddToLog(My.Resources.PlayoutStringResources.WritingStationAttributesText, AppLogItemStruct.SourceTypeEnum.Remote)

                With .MyriadDatabase

                    ' The loop runs over a copy so that Remove does not break the enumeration. A
                    ' blank-description attribute still used by items stays in the list. That
                    ' keeps its stored row from being deleted below, yet the write step skips it,
                    ' so the stored attribute survives unchanged.
                    For Each Attrib In attributes.ToList
                        If String.IsNullOrWhiteSpace(Attrib.Description) AndAlso .ReadItemCountUsingStationAttribute(stationId, Attrib.ItemType, Attrib.AttributeType, Attrib.AttributeNumber) = 0 Then
                            attributes.Remove(Attrib)
                        End If
                    Next

                    'We read the current attributes as they may need to be updated and deleted alongside the ones in the new attributes list
                    Dim CurrentAttributes As List(Of StationAttribute) = Await .ReadStationAttributesAsync(stationId, itemType, attributeType)
                    ' Nothing means the read failed; an empty list is valid and just means there
                    ' is nothing to delete.
                    If CurrentAttributes Is Nothing Then
                        Debug.Append("failed to read current attributes to update")
                        Return New BooleanResult(False, My.Resources.PlayoutStringResources.ExistingAttributesCouldNotBeReadToUpdateText)
                    End If

                    ' All deletes and writes share this one connection, which is disposed at End
                    ' Using, including on the early returns inside it.
                    Using MyConnection As SqlClient.SqlConnection = Await .GetNewDbConnectionAsync()

                        'Delete any current attributes to be updated which are not in the list to write
                        For Each CurrentAttribute In CurrentAttributes

                            ' Matching uses AttributeNumber, ItemType and AttributeType together.
                            ' For example, with stored numbers 3 and 5 and a new list holding only
                            ' 3, number 3 is kept for the write step and number 5 is deleted.
                            If attributes.Any(Function(a) a.AttributeNumber = CurrentAttribute.AttributeNumber AndAlso
                                                               a.ItemType = CurrentAttribute.ItemType AndAlso
                                                               a.AttributeType = CurrentAttribute.AttributeType) Then Continue For

                            ' On failure the method returns at once; deletions already made are
                            ' not undone here.
                            If Await .DeleteStationAttributeByCnAsync(MyConnection, CurrentAttribute, True) = False Then
                                Debug.Append($"failed to remove current attribute '{CurrentAttribute.ToString}'")
                                Return New BooleanResult(False, String.Format(My.Resources.PlayoutStringResources.ExistingAttributeValueCouldNotBeRemovedText, CurrentAttribute.ToString))
                            End If
                        Next

                        'Update the updated attributes
                        For Each Attribute In attributes
                            ' The station is forced to the requested id, whatever StationId the
                            ' caller sent.
                            Attribute.StationId = stationId
                            ' Blank descriptions, including Nothing, do not compare greater than
                            ' "", so in-use blank attributes kept earlier are not written.
                            If Attribute.Description > "" AndAlso .WriteStationAttributeByCn(MyConnection, Attribute) = False Then
                                Debug.Append($"failed to write attribute '{Attribute.ToString}'")
                                Return New BooleanResult(False, String.Format(My.Resources.PlayoutStringResources.AttributeValueCouldNotBeWrittenToTheDatabaseText, Attribute.ToString))
                            End If
                        Next
                    End Using

                End With

                'Send updates to other connections attached to the stream
                .TriggerDelayedAttributeReloadAsync()
                ' Neither reload call is awaited, so the method can return before the reloads
                ' finish.
                RemoteEditEngine.Current.TriggerDelayedAttributeReloadAsync()

                'Send update of history element
                If .LastStationAttributesWrittenStationId <> stationId OrElse .LastStationAttributesWrittenDateUtc = Date.MinValue OrElse Date.UtcNow > .LastStationAttributesWrittenDateUtc.AddSeconds(20) Then
                    ' The stamp is updated only when an entry is logged, so the 20-second window
                    ' is measured from the last logged write. For example, writes to one station
                    ' at 0, 15 and 25 seconds log at 0 and 25.
                    .LastStationAttributesWrittenStationId = stationId
                    .LastStationAttributesWrittenDateUtc = Date.UtcNow
                    RemoteConnection.MyriadDatabase.LogActionToHistory(New Directory6.EventItem(RemoteEvents.AttributesEdited, Directory6.DirectoryEventTypeEnum.WriteStationAttributesStored, RemoteConnection.StationName), stationId)
                End If

            End With

            Return BooleanResult.TrueResult

        Catch ex As Exception
            ' Every exception, including a missing connection, is reported and then wrapped in the
            ' returned result.
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New BooleanResult(ex)
        Finally
            ' Runs for every return inside the Try; the two early returns above it log their own
            ' exit instead.
            Debug.ExitMethod2(DebugMode.Standard, "")
        End Try

    End Function
#End Region

End Class
