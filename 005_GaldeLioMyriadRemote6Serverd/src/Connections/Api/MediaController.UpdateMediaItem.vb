' Applies a partial (PATCH) update to one stored media item over HTTP. The target is found by
' media ID or by external reference, the caller's right to edit it is checked, and the current
' item is read whole from the database. The raw request body is parsed again as a JSON object only
' to learn which fields the client actually sent, because the deserialised UpdatableMediaItem
' cannot tell an omitted field from one sent as null or a default. Only the fields that were sent
' are validated and copied onto the stored item, and each optional section sets or clears its bit
' in InformationLevel, which goes to WriteItem with the item. A validation failure returns a
' FailMessage before anything is written, and after a successful write the item is read again so
' the response shows what the database holds.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6.Sweepers
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPublicData.Core.Aiff
Imports GaldeLio.MyriadPublicData.Core.RIFFChunks
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Serverd.ConnectionsCOOL.APIControllers
Imports Newtonsoft.Json.Linq
Imports GaldeLio.MyriadDatabaseCore6.TaskBus
Imports System.Net.Http
Imports System.Web.Http
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources

Namespace Connections.Api
    Partial Public Class MediaController
        Inherits ApiController


        'Update a single media item based on supplied parameters
        <System.Web.Http.HttpPatch>
        <System.Web.Http.Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=True, AllowAccessViaUserToken:=True)>
        Public Async Function UpdateMediaItem(<FromBody()> item As UpdatableMediaItem, Optional mediaId As Integer = 0, Optional extRef As String = Nothing) As Task(Of ObjectResult(Of UpdatableMediaItem))
            ' Each Return in the body below is preceded by a matching Debug.ExitMethod call that
            ' carries the reason for leaving.
            Debug.EnterMethod()

            ' The counter is incremented before any validation, so rejected and failed requests
            ' are also counted under this method's name.
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", NameOf(UpdateMediaItem))

            'Make sure the database is connected
            Dim db = RemoteEditEngine.Current.InternalMyriadDatabase

            'Resolve the external reference into a media ID if supplied, and a media ID was not
            If mediaId = 0 AndAlso extRef > "" Then mediaId = db.Media.FindMediaIdByExternalReference(extRef, True)

            'Make sure a media ID was supplied
            If mediaId = 0 Then
                ' Reached when neither parameter gave an ID. Either mediaId kept its default of 0
                ' and extRef was Nothing or empty (VB treats Nothing as "" in the > comparison
                ' above), or the lookup returned 0 for the reference.
                Debug.ExitMethod("No Media ID supplied, or external reference could not be resolved")
                ' Every rejection in this method takes this form: a new ObjectResult that carries
                ' only a FailMessage and no item.
                Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = PlayoutStringResources.NoMediaIdSuppliedOrExternalReferenceCouldNotBeResolvedText}
            End If

            'Check if a valid media ID was supplied in the first place
            If Not db.IsMediaIdValid(mediaId) Then
                ' A non-zero ID may still not exist. It is checked here, before the permission
                ' test, so CanEditMediaItem is only asked about an ID that passed IsMediaIdValid.
                Debug.ExitMethod("Invalid Media ID")
                Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = "Invalid Media ID"}
            End If

            'Make sure this user is actually authorised to make changes --
            Dim identity = TryCast(User.Identity, Security.Claims.ClaimsIdentity)
            ' When User.Identity is not a ClaimsIdentity, this whole block is skipped: no per-user
            ' permission check runs and no task owner is recorded.
            If identity IsNot Nothing Then 'This should always be true, as we have already proved the Authorisation above
                ' The claims identity is mapped to validated connection info. Either that info or
                ' its User may be absent, and the null-conditional chain then yields Nothing.
                Dim validator = AuthorizedOpenApiConnections.GetValidatedUserInfo(identity)
                Dim myriadUser = validator?.User?.GetAsMyriadUser
                If myriadUser Is Nothing Then
                    Debug.ExitMethod("User not authenticated")
                    ' This covers both an identity that did not validate and a validated identity
                    ' with no matching user.
                    Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = GeneralResources.UserNotAuthenticatedText}
                End If

                'If they can't edit this media then complain
                If Not myriadUser.IsSystemAccount AndAlso Not DbCoreShared.CanEditMediaItem(mediaId, myriadUser, True) Then
                    ' Reached only for non-system accounts. A system account skips
                    ' CanEditMediaItem entirely, so it can edit any media ID that passed the
                    ' validity check.
                    Debug.ExitMethod("No permission to dest media id")
                    Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = PlayoutStringResources.UserDoesNotHavePermissionToUpdateMediaItemText}
                End If

                'Record the task owner
                RemoteEditEngine.Current.CurrentTaskMyriadUser.Value = myriadUser
            End If

            'Check that the client sent us a media item - will barf on their GUID if they didn't.
            If item Is Nothing Then
                ' This body check comes after the ID and permission checks, so a bad ID or a
                ' missing permission is reported first, even when no body was sent.
                Debug.ExitMethod("No Media Item supplied")
                Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = PlayoutStringResources.NoMediaItemSuppliedText}
            End If

            'Read the existing media item from the database
            Dim readResult = Await db.Media.ReadEntireItemAsync(mediaId)
            ' readResult can be Nothing, as well as its Result, hence the null-conditional
            ' operator. Both cases end in the failure just below.
            Dim existingMediaItem = readResult?.Result
            If existingMediaItem Is Nothing Then
                Debug.ExitMethod("Could not read existing media item")
                ' The read result is passed to the ObjectResult constructor, so the response is
                ' built from that result and not from a fixed message.
                Return New ObjectResult(Of UpdatableMediaItem)(readResult)
            End If

            'This is a workaround for occasional crashes on rare media items (where the duration string from the e.g. database cannot be converted to a timespan)
            If existingMediaItem.TotalLength < TimeSpan.Zero Then
                ' Clamping a stored negative length here means the negative-length check further
                ' down only ever applies to values the client sends. If the client omits
                ' TotalLength, the clamped zero is what gets written back.
                existingMediaItem.TotalLength = TimeSpan.Zero
            End If

            'The error message for all fields requiring arrays
            Const EMPTY_ARRAY_ERRSTRING As String = "If the {0} field is included then it must be set to a valid array, although that can be empty."

            'Check we can get the raw body from the request properties - cardinal value!
            Dim jsonBody As JObject = Nothing
            ' RawBody must already be in Request.Properties as a string. If the key is missing,
            ' the value is not a string, or the value is empty, jsonBody stays Nothing.
            If Request.Properties.ContainsKey("RawBody") Then
                Dim rawBody = TryCast(Request.Properties("RawBody"), String)
                If Not String.IsNullOrEmpty(rawBody) Then
                    ' JObject.Parse throws on malformed JSON or on a root that is not an object,
                    ' such as an array. This call sits outside the Try below, so such an exception
                    ' is not turned into a FailMessage here.
                    jsonBody = JObject.Parse(rawBody)
                End If
            End If
            If jsonBody Is Nothing Then
                ' Without the raw JSON there is no way to tell which fields were sent, so the
                ' update is refused rather than overwriting every field with deserialised
                ' defaults.
                Debug.ExitMethod("The request could not be processed as the data was lost during processing")
                Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = PlayoutStringResources.RequestCouldNotBeProcessedAsDataWasLostDuringProcessingText}
            End If

            'If the Guid is included then we must update that, providing it is not included in the database already
            If jsonBody.JsonFieldExists(NameOf(item.Guid)) Then
                ' Sending the Guid field with its default (Nothing) value is refused; it is not
                ' treated as a request to clear the Guid.
                If item.Guid = Nothing Then
                    Debug.ExitMethod("If the Guid field is included then it must be set to a valid Guid")
                    Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = PlayoutStringResources.GuidFieldIncludedThenMustBeSetToValidGuidText}
                End If
                ' The result is the media ID that already holds this Guid. Going by the check
                ' below, 0 means no item holds it.
                Dim findResult = Await db.Media.FindMediaIdByGuidAsync(item.Guid)
                ' Any lookup failure stops the update. In VB, > "" is false for both Nothing and
                ' an empty string, so only a non-empty message counts as a failure.
                If findResult.FailOrExceptionMessage > "" Then
                    Debug.ExitMethod("Error checking existing guid")
                    Return New ObjectResult(Of UpdatableMediaItem)(findResult)
                End If
                ' A Guid already held by this same item is accepted, so re-sending the item's
                ' current Guid does no harm. Example: when updating media 42, a Guid found on 42
                ' passes and a Guid found on 17 fails.
                If findResult.Result <> 0 AndAlso findResult.Result <> existingMediaItem.MediaId Then
                    Debug.ExitMethod("Guid already in use by another media item")
                    Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = String.Format(PlayoutStringResources.SpecifiedGuid0AlreadyInUseByAnotherMediaItemMediaId1Text, item.Guid.ToString, findResult.Result)}
                End If
                ' The Guid, and the ExternalReference below, are assigned before the Try block.
                ' Like every later change, they stay in memory only until WriteItem runs.
                existingMediaItem.Guid = item.Guid
            End If

            'If the ExternalReference is present then check that it does not clash with another or invalid.
            If jsonBody.JsonFieldExists(NameOf(item.ExternalReference)) Then
                ' Uniqueness is enforced only when the database setting requires it. Otherwise any
                ' value, duplicates included, is copied straight across.
                If db.DatabaseSettings.Media.ExternalReferencesMustBeUnique Then
                    Dim externalReferenceMediaId = Await db.Media.FindMediaIdByExternalReferenceAsync(item.ExternalReference, True)
                    ' As with the Guid, a match on this item's own ID is allowed, and 0 means no
                    ' item uses the reference.
                    If externalReferenceMediaId <> 0 AndAlso externalReferenceMediaId <> existingMediaItem.MediaId Then
                        Debug.ExitMethod("External reference already in use by another media item")
                        ' Both the clashing reference and the other item's media ID go into the
                        ' message, so the client can find the item that holds it.
                        Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = $"The specified External Reference ({item.ExternalReference}) is already in use by another media item (Media ID {externalReferenceMediaId})"}
                    End If
                End If
                ' There is no emptiness check here, so sending null or an empty string clears the
                ' external reference.
                existingMediaItem.ExternalReference = item.ExternalReference
            End If

            ' Everything from here to the Catch only changes existingMediaItem in memory. An early
            ' Return inside the block discards those changes, because the database write happens
            ' after the block.
            Try
                'Set the mediaitems values to those provided by the client, but only when they are included in the request

                If jsonBody.JsonFieldExists(NameOf(item.ItemType)) Then existingMediaItem.ItemType = item.ItemType

                ' Simple fields follow one pattern: a field is copied only when its NameOf
                ' property name appears as a key in the raw JSON. An explicit null is copied as
                ' null, while an omitted field keeps its stored value.
                If jsonBody.JsonFieldExists(NameOf(item.ContentType)) Then existingMediaItem.ContentType = item.ContentType

                ' The title may be changed but never blanked: null, empty and whitespace-only
                ' values are all refused.
                If jsonBody.JsonFieldExists(NameOf(item.ItemTitle)) Then
                    If String.IsNullOrWhiteSpace(item.ItemTitle) Then
                        Debug.ExitMethod("ItemTitle cannot be set to null or an empty string")
                        Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = PlayoutStringResources.ItemtitleCannotBeSetToNullOrAnEmptyStringText}
                    End If
                    existingMediaItem.ItemTitle = item.ItemTitle
                End If
                ' This runs whether or not ItemTitle was sent, so a stored item with a blank title
                ' is saved with the placeholder untitled text.
                If String.IsNullOrWhiteSpace(existingMediaItem.ItemTitle) Then existingMediaItem.ItemTitle = DatabaseResources.UntitledText

                ' AlbumTitle has no blank check, so unlike ItemTitle it can be cleared.
                If jsonBody.JsonFieldExists(NameOf(item.AlbumTitle)) Then existingMediaItem.AlbumTitle = item.AlbumTitle

                ' Artists are replaced as a whole: the stored list is emptied, then each supplied
                ' artist is added back in the order given.
                If jsonBody.JsonFieldExists(NameOf(item.Artists)) Then
                    existingMediaItem.Artists.Clear()
                    For Each artist In item.Artists
                        ' Each artist goes through AddArtist with 0 as the first argument; it is
                        ' not put into the Artists list directly.
                        existingMediaItem.AddArtist(0, artist)
                    Next
                End If

                ' ItemDescription, DisplayAs, DisplayBy and OriginalMediaLocation are plain copies
                ' with no validation.
                If jsonBody.JsonFieldExists(NameOf(item.ItemDescription)) Then existingMediaItem.ItemDescription = item.ItemDescription

                If jsonBody.JsonFieldExists(NameOf(item.DisplayAs)) Then existingMediaItem.DisplayAs = item.DisplayAs

                If jsonBody.JsonFieldExists(NameOf(item.DisplayBy)) Then existingMediaItem.DisplayBy = item.DisplayBy

                If jsonBody.JsonFieldExists(NameOf(item.OriginalMediaLocation)) Then existingMediaItem.OriginalMediaLocation = item.OriginalMediaLocation

                ' Sending Levels builds a new levels object from scratch, so no stored level value
                ' survives, whatever the request holds.
                If jsonBody.JsonFieldExists(NameOf(item.Levels)) Then
                    existingMediaItem.Levels = New MediaItemLevels With {.LevelsSummary = New Multimedia6.LevelsSummary}
                    ' If Levels is sent as null, every ?. access yields Nothing, and each level
                    ' property receives the default value for its type.
                    existingMediaItem.Levels.CustomGaindB = item.Levels?.CustomGaindB
                    existingMediaItem.Levels.LevelsSummary.LeftMaxdB = item.Levels?.LeftMaxdB
                    existingMediaItem.Levels.LevelsSummary.RightMaxdB = item.Levels?.RightMaxdB
                    existingMediaItem.Levels.LevelsSummary.LeftRMSClassic = item.Levels?.LeftRMSClassic
                    existingMediaItem.Levels.LevelsSummary.RightRMSClassic = item.Levels?.RightRMSClassic
                End If

                ' Attributes are handled per station. RemoveAllAttributes is called only for
                ' stations listed in the request, and the new attributes are then added for that
                ' station.
                If jsonBody.JsonFieldExists(NameOf(item.PerStationAttributes)) Then
                    'Remove all of the existing attributes, then add back in the ones provided by the request
                    If item.PerStationAttributes Is Nothing Then
                        ' Sending this field as null is refused, while an empty array is accepted.
                        Debug.ExitMethod(String.Format(EMPTY_ARRAY_ERRSTRING, NameOf(item.PerStationAttributes)))
                        Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = PlayoutStringResources.PerstationattributesFieldIncludedThenMustBeSetToValidArrayAlthoughThatCanBeEmptyText}
                    End If
                    For Each stationAttributes In item.PerStationAttributes
                        '2.10.4 Myriad.Core Assembly: Updatable Media Item
                        'item attributes are an optional parameter, so all of them should be deleted, then set accordingly if they are passed through with the updatable media item.
                        existingMediaItem.RemoveAllAttributes(stationAttributes.StationId)
                        ' When HasItems is false, the station gets no new attributes after the
                        ' removal above.
                        If stationAttributes.Attributes.HasItems Then
                            For Each attribute In stationAttributes.Attributes
                                ' Each supplied attribute becomes a new ItemAttribute tied to this
                                ' station. SetIntoAttribute fills in its other values below.
                                Dim newAttribute As New ItemAttribute With {.StationId = stationAttributes.StationId}
                                ' An attribute given only by description (Number 0 and a non-empty
                                ' Description) is looked up among the station's attributes for
                                ' this item type and attribute type. A Number that is already set
                                ' takes priority over the description.
                                If attribute.Number = 0 AndAlso attribute.Description > "" Then
                                    Dim attr = db.FindAttributeByDescription(attribute.Description, stationAttributes.StationId, existingMediaItem.ItemType, attribute.Type, False)
                                    If attr Is Nothing Then
                                        ' A description that cannot be resolved fails the whole
                                        ' request. The message names the attribute type and
                                        ' description, so the client can see which entry failed.
                                        Debug.ExitMethod($"PerStationAttribute {attribute.Type} '{attribute.Description}' could not be found in the Station Attributes")
                                        Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = $"PerStationAttribute {attribute.Type} '{attribute.Description}' could not be found in the Station Attributes"}
                                    End If
                                    ' The resolved number is written back onto the request's
                                    ' attribute, so the index search and SetIntoAttribute below
                                    ' both use it.
                                    attribute.Number = attr.AttributeNumber
                                End If
                                ' An Index of 0 asks for the next free index: one more than the
                                ' highest index on the item for the same station, type and number.
                                ' Example: existing indexes 1 and 2 give 3, and none gives
                                ' DefaultIfEmpty's 0, so 1. Attributes added earlier in this loop
                                ' count, since they are already in ItemAttributes.
                                If attribute.Index = 0 Then
                                    attribute.Index = (From attr In existingMediaItem.ItemAttributes
                                    Where attr.StationId = stationAttributes.StationId AndAlso attr.AttributeType = attribute.Type AndAlso attr.AttributeNumber = attribute.Number
                                    Select attr.AttributeIndex).DefaultIfEmpty(0).Max + 1
                                End If
                                attribute.SetIntoAttribute(newAttribute)
                                existingMediaItem.ItemAttributes.Add(newAttribute)
                            Next
                        End If
                    Next
                    ' The Attributes bit is set when the field was sent and cleared when it was
                    ' not, so the level passed to WriteItem shows whether this section was
                    ' supplied.
                    existingMediaItem.InformationLevel = existingMediaItem.InformationLevel Or MediaItemAdditionalInfoEnum.Attributes
                Else
                    ' Clearing uses And Not, so every other InformationLevel bit keeps its value.
                    existingMediaItem.InformationLevel = existingMediaItem.InformationLevel And Not MediaItemAdditionalInfoEnum.Attributes
                End If

                ' As with attributes, sending this field as null is refused. Each listed station's
                ' scheduling is fetched with GetScheduling and reset with SetToDefaults before the
                ' request's values are applied.
                If jsonBody.JsonFieldExists(NameOf(item.PerStationScheduling)) Then
                    If item.PerStationScheduling Is Nothing Then
                        Debug.ExitMethod(String.Format(EMPTY_ARRAY_ERRSTRING, NameOf(item.PerStationScheduling)))
                        Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = PlayoutStringResources.PerstationschedulingFieldIncludedThenMustBeSetToValidArrayAlthoughThatCanBeEmptyText}
                    End If
                    For Each station In item.PerStationScheduling
                        Dim scheduling = existingMediaItem.GetScheduling(station.StationId, True)
                        scheduling.SetToDefaults()
                        ' AllowedToSchedule is stored inverted, as SchedulingInhibited.
                        scheduling.SchedulingInhibited = Not station.Info.AllowedToSchedule
                        ' Only days that already exist in DayHourRestrictions after SetToDefaults
                        ' are updated. A restriction for any other day is skipped without error.
                        If station.Info.DayRestrictions.HasItems Then
                            For Each restriction In station.Info.DayRestrictions
                                ' The day's entry receives the value produced by the request's
                                ' GetDayHourRestrictionValue.
                                If scheduling.DayHourRestrictions.ContainsKey(restriction.DayOfWeek) Then scheduling.DayHourRestrictions(restriction.DayOfWeek).SetDayHourRestrictionValue(restriction.GetDayHourRestrictionValue)
                            Next
                        End If
                    Next
                    ' The Scheduling bit is set or cleared the same way as the Attributes bit.
                    existingMediaItem.InformationLevel = existingMediaItem.InformationLevel Or MediaItemAdditionalInfoEnum.Scheduling
                Else
                    existingMediaItem.InformationLevel = existingMediaItem.InformationLevel And Not MediaItemAdditionalInfoEnum.Scheduling
                End If

                ' IsSweeper, Ending and OutCue are copied as sent, with no checks.
                If jsonBody.JsonFieldExists(NameOf(item.IsSweeper)) Then existingMediaItem.IsSweeper = item.IsSweeper

                If jsonBody.JsonFieldExists(NameOf(item.Ending)) Then existingMediaItem.Ending = item.Ending

                If jsonBody.JsonFieldExists(NameOf(item.OutCue)) Then existingMediaItem.OutCue = item.OutCue

                ' All dates arrive as UTC and are stored after conversion to the server's local
                ' time with ToLocalTime. A null clears the stored date.
                If jsonBody.JsonFieldExists(NameOf(item.StartDateTimeUtc)) Then
                    If item.StartDateTimeUtc.HasValue Then
                        existingMediaItem.StartDateTime = item.StartDateTimeUtc.Value.ToLocalTime
                    Else
                        existingMediaItem.StartDateTime = Nothing
                    End If
                End If

                ' The ordering check below runs only when EndDateTimeUtc is sent, and compares
                ' against the start as it stands after any change above. Equal times are refused.
                ' Example: start 09:00 with end 09:00 fails, and end 09:01 passes.
                If jsonBody.JsonFieldExists(NameOf(item.EndDateTimeUtc)) Then
                    If item.EndDateTimeUtc.HasValue Then
                        existingMediaItem.EndDateTime = item.EndDateTimeUtc.Value.ToLocalTime
                    Else
                        existingMediaItem.EndDateTime = Nothing
                    End If
                    'Check if the end date time is now less than the start date time
                    If existingMediaItem.StartDateTime IsNot Nothing AndAlso existingMediaItem.EndDateTime IsNot Nothing AndAlso existingMediaItem.StartDateTime >= existingMediaItem.EndDateTime Then
                        Debug.ExitMethod("The EndDateTimeUtc must be greater than the StartDateTimeUtc")
                        Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = "The EndDateTimeUtc must be greater than the StartDateTimeUtc"}
                    End If
                End If

                If jsonBody.JsonFieldExists(NameOf(item.DeleteDateTimeUtc)) Then
                    If item.DeleteDateTimeUtc.HasValue Then
                        existingMediaItem.DeleteDateTime = item.DeleteDateTimeUtc.Value.ToLocalTime
                        ' A new delete date must be strictly after the start and after the end,
                        ' where those are set; a missing date skips its comparison. These checks
                        ' run only when a non-null delete date is sent.
                        If existingMediaItem.StartDateTime IsNot Nothing AndAlso existingMediaItem.DeleteDateTime IsNot Nothing AndAlso existingMediaItem.StartDateTime >= existingMediaItem.DeleteDateTime Then
                            Debug.ExitMethod("The DeleteDateTimeUtc must be greater than the StartDateTimeUtc")
                            Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = "The DeleteDateTimeUtc must be greater than the StartDateTimeUtc"}
                        End If
                        If existingMediaItem.EndDateTime IsNot Nothing AndAlso existingMediaItem.DeleteDateTime IsNot Nothing AndAlso existingMediaItem.EndDateTime >= existingMediaItem.DeleteDateTime Then
                            Debug.ExitMethod("The DeleteDateTimeUtc must be greater than the EndDateTimeUtc")
                            Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = "The DeleteDateTimeUtc must be greater than the EndDateTimeUtc"}
                        End If
                    Else
                        existingMediaItem.DeleteDateTime = Nothing
                    End If
                End If

                ' CreatedDateTime can be set or cleared freely, with no ordering check against the
                ' other dates.
                If jsonBody.JsonFieldExists(NameOf(item.CreatedDateTimeUtc)) Then
                    If item.CreatedDateTimeUtc.HasValue Then
                        existingMediaItem.CreatedDateTime = item.CreatedDateTimeUtc.Value.ToLocalTime
                    Else
                        existingMediaItem.CreatedDateTime = Nothing
                    End If
                End If

                'check that not trying to set lastmodifieddatetimeutc - it's a readonly field
                If jsonBody.JsonFieldExists(NameOf(item.LastModifiedDateTimeUtc)) Then
                    ' Read-only fields are refused, not ignored, so a request that contains one of
                    ' these keys fails even if the value is unchanged.
                    Debug.ExitMethod("The LastModifiedDateTimeUtc field cannot be modified")
                    Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = PlayoutStringResources.LastmodifieddatetimeutcFieldCannotBeModifiedText}
                End If

                'check that not trying to set mostrecentplaydatetimeutc - it's a readonly field
                If jsonBody.JsonFieldExists(NameOf(item.MostRecentPlayDateTimeUtc)) Then
                    Debug.ExitMethod("The MostRecentPlayDateTimeUtc field cannot be modified")
                    Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = PlayoutStringResources.MostrecentplaydatetimeutcFieldCannotBeModifiedText}
                End If

                If jsonBody.JsonFieldExists(NameOf(item.ItemStatus)) Then existingMediaItem.ItemStatus = item.ItemStatus

                If jsonBody.JsonFieldExists(NameOf(item.ItemStatusReference)) Then existingMediaItem.ItemStatusReference = item.ItemStatusReference

                ' Notes are replaced as a whole, and the Notes bit of InformationLevel is set or
                ' cleared like the other optional sections.
                If jsonBody.JsonFieldExists(NameOf(item.Notes)) Then
                    existingMediaItem.Notes.Clear()
                    For Each note In item.Notes
                        existingMediaItem.Notes.Add(note)
                    Next
                    existingMediaItem.InformationLevel = existingMediaItem.InformationLevel Or MediaItemAdditionalInfoEnum.Notes
                Else
                    existingMediaItem.InformationLevel = existingMediaItem.InformationLevel And Not MediaItemAdditionalInfoEnum.Notes
                End If

                ' AudioFormat is refused in the same way as the read-only date fields. Any edits
                ' already applied above are then lost, because nothing has been written yet.
                If jsonBody.JsonFieldExists(NameOf(item.AudioFormat)) Then
                    Debug.ExitMethod("The AudioFormat field cannot be modified")
                    Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = PlayoutStringResources.AudioformatFieldCannotBeModifiedText}
                End If

                ' A null colour restores MediaItem's default colour rather than storing no colour.
                ' BackColor below follows the same rule.
                If jsonBody.JsonFieldExists(NameOf(item.TextColor)) Then
                    If item.TextColor.HasValue Then
                        existingMediaItem.TextColor = item.TextColor.Value
                    Else
                        existingMediaItem.TextColor = MediaItem.DefaultTextColor
                    End If
                End If

                If jsonBody.JsonFieldExists(NameOf(item.BackColor)) Then
                    If item.BackColor.HasValue Then
                        existingMediaItem.BackColor = item.BackColor.Value
                    Else
                        existingMediaItem.BackColor = MediaItem.DefaultBackColor
                    End If
                End If

                If jsonBody.JsonFieldExists(NameOf(item.CommandText)) Then existingMediaItem.CommandText = item.CommandText

                If jsonBody.JsonFieldExists(NameOf(item.FirstReleaseYear)) Then existingMediaItem.FirstReleaseYear = item.FirstReleaseYear

                ' TotalLength can only be written when the database's playout-mode setting tested
                ' here is off. A negative value is refused as well.
                If jsonBody.JsonFieldExists(NameOf(item.TotalLength)) Then
                    If db.DatabaseSettings.Media.IsDatabasePlayoutModeMyriadPlayout Then
                        Debug.ExitMethod("The TotalLength field cannot be modified in a database that is configured to work with Myriad Playout")
                        Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = PlayoutStringResources.TotallengthFieldCannotBeModifiedInDatabaseThatConfiguredToWorkWithMyriadPlayoutText}
                    ElseIf item.TotalLength < TimeSpan.Zero Then
                        Debug.ExitMethod("The TotalLength field cannot be set to less than zero")
                        Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = PlayoutStringResources.TotallengthFieldCannotBeSetToLessThanZeroText}
                    Else
                        existingMediaItem.TotalLength = item.TotalLength
                    End If
                End If

                ' The timing ranges share these rules: null is refused, no point may be negative,
                ' and Start must not exceed End, though Start equal to End is allowed. Example:
                ' Start 0:05 with End 0:03 fails, and Start 0:05 with End 0:05 passes.
                If jsonBody.JsonFieldExists(NameOf(item.MediaLength)) Then
                    If item.MediaLength Is Nothing Then
                        Debug.ExitMethod("MediaLength cannot be set to null")
                        Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = PlayoutStringResources.MedialengthCannotBeSetToNullText}
                    ElseIf item.MediaLength.Start < TimeSpan.Zero OrElse item.MediaLength.End < TimeSpan.Zero Then
                        Debug.ExitMethod("MediaLength start and end times cannot be less than zero")
                        Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = PlayoutStringResources.MedialengthStartEndTimesCannotBeLessThanZeroText}
                    ElseIf item.MediaLength.Start > item.MediaLength.End Then
                        Debug.ExitMethod("MediaLength start time cannot be greater than the end time")
                        Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = PlayoutStringResources.MedialengthStartTimeCannotBeGreaterThanEndTimeText}
                    Else
                        existingMediaItem.MediaLength = item.MediaLength
                    End If
                End If

                If jsonBody.JsonFieldExists(NameOf(item.Intro)) Then
                    If item.Intro Is Nothing Then
                        Debug.ExitMethod("Intro cannot be set to null")
                        Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = PlayoutStringResources.IntroCannotBeSetToNullText}
                    ElseIf item.Intro.Start < TimeSpan.Zero OrElse item.Intro.Middle < TimeSpan.Zero OrElse item.Intro.End < TimeSpan.Zero Then
                        Debug.ExitMethod("Intro start, middle and end times cannot be less than zero")
                        Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = PlayoutStringResources.IntroStartMiddleEndTimesCannotBeLessThanZeroText}
                    ElseIf item.Intro.Start > item.Intro.End Then
                        Debug.ExitMethod("Intro start time cannot be greater than the end time")
                        Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = PlayoutStringResources.IntroStartTimeCannotBeGreaterThanEndTimeText}
                    Else
                        existingMediaItem.Intro = item.Intro
                    End If
                End If

                If jsonBody.JsonFieldExists(NameOf(item.Hook)) Then
                    If item.Hook Is Nothing Then
                        Debug.ExitMethod("Hook cannot be set to null")
                        Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = PlayoutStringResources.HookCannotBeSetToNullText}
                    ElseIf item.Hook.Start < TimeSpan.Zero OrElse item.Hook.Middle < TimeSpan.Zero OrElse item.Hook.End < TimeSpan.Zero Then
                        Debug.ExitMethod("Hook start, middle and end times cannot be less than zero")
                        Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = PlayoutStringResources.HookStartMiddleEndTimesCannotBeLessThanZeroText}
                    ElseIf item.Hook.Start > item.Hook.End Then
                        Debug.ExitMethod("Hook start time cannot be greater than the end time")
                        Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = PlayoutStringResources.HookStartTimeCannotBeGreaterThanEndTimeText}
                    Else
                        existingMediaItem.Hook = item.Hook
                    End If
                End If

                If jsonBody.JsonFieldExists(NameOf(item.Extro)) Then
                    If item.Extro Is Nothing Then
                        Debug.ExitMethod("Extro cannot be set to null")
                        Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = PlayoutStringResources.ExtroCannotBeSetToNullText}
                    ElseIf item.Extro.Start < TimeSpan.Zero OrElse item.Extro.Middle < TimeSpan.Zero OrElse item.Extro.End < TimeSpan.Zero Then
                        Debug.ExitMethod("Extro start, middle and end times cannot be less than zero")
                        Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = PlayoutStringResources.ExtroStartMiddleEndTimesCannotBeLessThanZeroText}
                    ElseIf item.Extro.Start > item.Extro.End Then
                        Debug.ExitMethod("Extro start time cannot be greater than the end time")
                        Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = PlayoutStringResources.ExtroStartTimeCannotBeGreaterThanEndTimeText}
                    Else
                        existingMediaItem.Extro = item.Extro
                    End If
                End If

                ' The stored loops are cleared before the new ones are validated. If a loop fails,
                ' the method returns before WriteItem, so the cleared list is never saved.
                If jsonBody.JsonFieldExists(NameOf(item.Loops)) Then
                    existingMediaItem.Loops.Clear()
                    ' When HasItems is false, the item is left with no loops.
                    If item.Loops.HasItems Then
                        For Each loop1 In item.Loops
                            ' Each loop follows the same rules as MediaLength: no negative points,
                            ' and Start not after End.
                            If loop1.Start < TimeSpan.Zero OrElse loop1.End < TimeSpan.Zero Then
                                Debug.ExitMethod("Loop start and end times cannot be less than zero")
                                Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = PlayoutStringResources.LoopStartEndTimesCannotBeLessThanZeroText}
                            ElseIf loop1.Start > loop1.End Then
                                Debug.ExitMethod("Loop start time cannot be greater than the end time")
                                Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = PlayoutStringResources.LoopStartTimeCannotBeGreaterThanEndTimeText}
                            End If
                            existingMediaItem.Loops.Add(loop1)
                        Next
                    End If
                End If

                ' This is called after every timing field (length, intro, hook, extro, loops) has
                ' been applied, and on every request, even one that sends none of them.
                existingMediaItem.CheckTimings()

                ' Custom fields are replaced as a whole. Each pair's Item1 is the key and Item2
                ' the value, written through the indexer, so a repeated key keeps its last value.
                If jsonBody.JsonFieldExists(NameOf(item.CustomFields)) Then
                    If item.CustomFields Is Nothing Then
                        Debug.ExitMethod("CustomFields cannot be set to null")
                        Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = PlayoutStringResources.CustomfieldsCannotBeSetToNullText}
                    End If
                    existingMediaItem.CustomFields.Clear()
                    For Each customField In item.CustomFields
                        existingMediaItem.CustomFields(customField.Item1) = customField.Item2
                    Next
                    existingMediaItem.InformationLevel = existingMediaItem.InformationLevel Or MediaItemAdditionalInfoEnum.CustomFields
                Else
                    existingMediaItem.InformationLevel = existingMediaItem.InformationLevel And Not MediaItemAdditionalInfoEnum.CustomFields
                End If

                If jsonBody.JsonFieldExists(NameOf(item.MusicBrainzId)) Then existingMediaItem.MusicBrainzId = item.MusicBrainzId

                If jsonBody.JsonFieldExists(NameOf(item.TimeStretchOption)) Then existingMediaItem.TimeStretchOption = item.TimeStretchOption

                ' Related items are always replaced, never merged. If the field is sent as null or
                ' without a list, the stored list is just emptied.
                If jsonBody.JsonFieldExists(NameOf(item.RelatedItems)) Then
                    'here we clear the list, and if there is anything else we make a new copy so we dont take someone elses item
                    If existingMediaItem.RelatedMediaItems Is Nothing Then
                        existingMediaItem.RelatedMediaItems = New MediaItems
                    Else
                        existingMediaItem.RelatedMediaItems.Clear()
                    End If

                    If item.RelatedItems IsNot Nothing AndAlso item.RelatedItems.RelatedMediaItems IsNot Nothing Then
                        For Each relatedItem In item.RelatedItems.RelatedMediaItems
                            existingMediaItem.RelatedMediaItems.Add(New MediaItem(relatedItem))
                        Next
                    End If

                    'and set the selected related one if we have one
                    If item.RelatedItems IsNot Nothing AndAlso item.RelatedItems.SelectedRelatedMediaItemIndex IsNot Nothing Then
                        ' The selected index changes only when the request supplies one; otherwise
                        ' the previously stored index is kept.
                        existingMediaItem.SelectedRelatedMediaItemIndex = item.RelatedItems.SelectedRelatedMediaItemIndex.Value
                    End If
                End If

                ' NowPlayingItems takes the request's list object itself, not a copy, and a null
                ' becomes a new empty list.
                If jsonBody.JsonFieldExists(NameOf(item.NowPlayingItems)) Then
                    If item.NowPlayingItems IsNot Nothing Then
                        existingMediaItem.NowPlayingItems = item.NowPlayingItems
                    Else
                        existingMediaItem.NowPlayingItems = New List(Of MediaNowPlayingItem)
                    End If
                End If

                ' A null BoundItemInfo unbinds the item by setting both the bound media ID and the
                ' position to zero.
                If jsonBody.JsonFieldExists(NameOf(item.BoundItemInfo)) Then
                    If item.BoundItemInfo IsNot Nothing Then
                        existingMediaItem.BoundItemMediaId = item.BoundItemInfo.BoundItemMediaId
                        existingMediaItem.BoundItemPosition = item.BoundItemInfo.BoundItemPosition
                    Else
                        existingMediaItem.BoundItemMediaId = 0
                        existingMediaItem.BoundItemPosition = 0
                    End If
                End If

                'Copyright information
                If existingMediaItem.Copyright Is Nothing Then existingMediaItem.Copyright = New MediaCopyright
                existingMediaItem.InformationLevel = existingMediaItem.InformationLevel And Not MediaItemAdditionalInfoEnum.CopyrightInfo
                If jsonBody.JsonFieldExists(NameOf(item.CopyrightTitle)) Then
                    existingMediaItem.Copyright.CopyrightTitle = item.CopyrightTitle
                    existingMediaItem.InformationLevel = existingMediaItem.InformationLevel Or MediaItemAdditionalInfoEnum.CopyrightInfo
                End If
                If jsonBody.JsonFieldExists(NameOf(item.Performer)) Then
                    existingMediaItem.Copyright.Performer = item.Performer
                    existingMediaItem.InformationLevel = existingMediaItem.InformationLevel Or MediaItemAdditionalInfoEnum.CopyrightInfo
                End If
                If jsonBody.JsonFieldExists(NameOf(item.RecordingNumber)) Then
                    existingMediaItem.Copyright.RecordingNumber = item.RecordingNumber
                    existingMediaItem.InformationLevel = existingMediaItem.InformationLevel Or MediaItemAdditionalInfoEnum.CopyrightInfo
                End If
                If jsonBody.JsonFieldExists(NameOf(item.RecordLabel)) Then
                    existingMediaItem.Copyright.RecordLabel = item.RecordLabel
                    existingMediaItem.InformationLevel = existingMediaItem.InformationLevel Or MediaItemAdditionalInfoEnum.CopyrightInfo
                End If
                If jsonBody.JsonFieldExists(NameOf(item.ISRC)) Then
                    existingMediaItem.Copyright.ISRC = item.ISRC
                    existingMediaItem.InformationLevel = existingMediaItem.InformationLevel Or MediaItemAdditionalInfoEnum.CopyrightInfo
                End If
                If jsonBody.JsonFieldExists(NameOf(item.License)) Then
                    existingMediaItem.Copyright.License = item.License
                    existingMediaItem.InformationLevel = existingMediaItem.InformationLevel Or MediaItemAdditionalInfoEnum.CopyrightInfo
                End If
                If jsonBody.JsonFieldExists(NameOf(item.Composer)) Then
                    existingMediaItem.Copyright.Composer = item.Composer
                    existingMediaItem.InformationLevel = existingMediaItem.InformationLevel Or MediaItemAdditionalInfoEnum.CopyrightInfo
                End If
                If jsonBody.JsonFieldExists(NameOf(item.Lyricist)) Then
                    existingMediaItem.Copyright.Lyricist = item.Lyricist
                    existingMediaItem.InformationLevel = existingMediaItem.InformationLevel Or MediaItemAdditionalInfoEnum.CopyrightInfo
                End If
                If jsonBody.JsonFieldExists(NameOf(item.Publisher)) Then
                    existingMediaItem.Copyright.Publisher = item.Publisher
                    existingMediaItem.InformationLevel = existingMediaItem.InformationLevel Or MediaItemAdditionalInfoEnum.CopyrightInfo
                End If
                If jsonBody.JsonFieldExists(NameOf(item.Promoter)) Then
                    existingMediaItem.Copyright.Promoter = item.Promoter
                    existingMediaItem.InformationLevel = existingMediaItem.InformationLevel Or MediaItemAdditionalInfoEnum.CopyrightInfo
                End If
                If jsonBody.JsonFieldExists(NameOf(item.Address)) Then
                    existingMediaItem.Copyright.Address = item.Address
                    existingMediaItem.InformationLevel = existingMediaItem.InformationLevel Or MediaItemAdditionalInfoEnum.CopyrightInfo
                End If
                If jsonBody.JsonFieldExists(NameOf(item.PRS)) Then
                    existingMediaItem.Copyright.PRS = item.PRS
                    existingMediaItem.InformationLevel = existingMediaItem.InformationLevel Or MediaItemAdditionalInfoEnum.CopyrightInfo
                End If
                ' A value sets the duration and marks it as an override. A null only clears the
                ' override flag and leaves the old TotalDuration value in place; MusicDuration
                ' below works the same way.
                If jsonBody.JsonFieldExists(NameOf(item.CopyrightTotalDuration)) Then
                    If item.CopyrightTotalDuration.HasValue Then
                        existingMediaItem.Copyright.TotalDuration = item.CopyrightTotalDuration.Value
                        existingMediaItem.Copyright.HasTotalDurationOverride = True
                    Else
                        existingMediaItem.Copyright.HasTotalDurationOverride = False
                    End If
                    existingMediaItem.InformationLevel = existingMediaItem.InformationLevel Or MediaItemAdditionalInfoEnum.CopyrightInfo
                End If
                If jsonBody.JsonFieldExists(NameOf(item.CopyrightMusicDuration)) Then
                    If item.CopyrightMusicDuration.HasValue Then
                        existingMediaItem.Copyright.MusicDuration = item.CopyrightMusicDuration.Value
                        existingMediaItem.Copyright.HasMusicDurationOverride = True
                    Else
                        existingMediaItem.Copyright.HasMusicDurationOverride = False
                    End If
                    existingMediaItem.InformationLevel = existingMediaItem.InformationLevel Or MediaItemAdditionalInfoEnum.CopyrightInfo
                End If
                If jsonBody.JsonFieldExists(NameOf(item.CopyrightCustom)) Then
                    existingMediaItem.Copyright.Custom1 = Nothing : existingMediaItem.Copyright.Custom2 = Nothing : existingMediaItem.Copyright.Custom3 = Nothing : existingMediaItem.Copyright.Custom4 = Nothing
                    If item.CopyrightCustom IsNot Nothing Then
                        For Each cust In item.CopyrightCustom
                            Select Case cust.Item1
                                Case 1 : existingMediaItem.Copyright.Custom1 = cust.Item2
                                Case 2 : existingMediaItem.Copyright.Custom2 = cust.Item2
                                Case 3 : existingMediaItem.Copyright.Custom3 = cust.Item2
                                Case 4 : existingMediaItem.Copyright.Custom4 = cust.Item2
                            End Select
                        Next
                    End If
                    existingMediaItem.InformationLevel = existingMediaItem.InformationLevel Or MediaItemAdditionalInfoEnum.CopyrightInfo
                End If

            Catch ex As Exception
                ' An exception thrown while applying fields is reported through ReportError, and
                ' its message is returned together with the exception. Nothing has been written to
                ' the database at this point.
                Dim errorString = ReportError("processing the media item update", ex, True, False)
                Debug.ExitMethod("failed")
                Return New ObjectResult(Of UpdatableMediaItem)(errorString, ex)
            End Try

            'write the whole item back again to the database, rather than just updating what changed
            If Not db.Media.WriteItem(existingMediaItem, existingMediaItem.InformationLevel, MyriadMedia.WriteMediaItemFlags.UpdateAllExceptMetadata Or MyriadMedia.WriteMediaItemFlags.DoNotSendSMChangedMessage) Then
                ' WriteItem receives the whole item, the InformationLevel built above, and write
                ' flags combined with Or. A False return is reported with a generic failure
                ' message.
                Debug.ExitMethod("Failed to update media item in database")
                Return New ObjectResult(Of UpdatableMediaItem) With {.FailMessage = DatabaseResources.FailedToUpdateMediaItemText}
            End If


            'read the item again from the database so that we send back what's in there.
            Dim updatedItemResult = Await db.Media.ReadEntireItemAsync(mediaId)
            ' The response is built from a fresh read, not from existingMediaItem, so it shows
            ' what the database actually stored. The read item is converted to the API shape using
            ' the station attribute definitions.
            Dim mitem = updatedItemResult?.Result
            Dim updatableItem As New UpdatableMediaItem(mitem, db.StationsAttributes)

            Debug.ExitMethod()

            Return New ObjectResult(Of UpdatableMediaItem)(updatableItem)

        End Function

    End Class
End Namespace
