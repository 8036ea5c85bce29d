#Region "Imports"

Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadMediaEngineCore6

#End Region 'Imports

Namespace Connections.Api
    ''' <summary>
    ''' Class MediaController.
    ''' </summary>
    Public Class MediaController
        Inherits ApiController

#Region "Constructors"

        ''' <summary>
        ''' Initializes a new instance of the <see cref="MediaController" /> class.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="MediaController" /> class.
        ''' </summary>
        ''' <param name="isSharedInstance">if set to <c>true</c> [is shared instance].</param>
        Public Sub New(ByVal isSharedInstance As Boolean)
            ' Only the shared instance gets an ObjectWatcher; other instances keep SharedMetrics
            ' as Nothing.
            If isSharedInstance Then
                SharedMetrics = New ObjectWatcher(Me, True, True)
            End If
        End Sub

#End Region 'Constructors

#Region "Methods"

        ''' <summary>
        ''' Read details of a single item, including basic metadata (but not including marker list or attributes)
        ''' </summary>
        ''' <param name="mediaId">The ID number of the item to be read.</param>
        ''' <param name="attributesStationId">Optional, used only to optimise the reading of Recommended rules for random items; random items will be populated with random metadata based on the station's selection of attribute items. If attributes have already been read and stored in the attributes code, and if the stationId of that store is the same as the value attributesStationId, then those attributes will be used to resolve random metadata rather than creating a new store, which will be a very small performance saving.</param>
        ''' <param name="additionalInfo">Optional. Has no effect for backward compatibility.</param>
        ''' <returns>The <see cref="MediaItem"/>.</returns>
        <HttpGet()>
        <System.Web.Http.Authorize()>
        <AuthorizeByApiKey(NeedsWritePermission:=False)>
        Public Function ReadItem(ByVal mediaId As Integer,
                                 Optional ByVal attributesStationId As Integer = 0,
                                 Optional ByVal additionalInfo As MediaItemAdditionalInfoEnum = Nothing) As ObjectResult(Of MediaItem)

            ' This is counted before any check, so rejected requests are counted too.
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "ReadItem")

            ' The null-conditional makes a missing Application and a closed database take the same
            ' early return.
            If Application?.MyriadDatabase Is Nothing Then Return New ObjectResult(Of MediaItem)(Nothing, My.Resources.DatabaseResources.NoDatabaseOpenText)
            With Application.MyriadDatabase.Media
                If Not .IsMediaIdValid(mediaId) Then Return New ObjectResult(Of MediaItem)(Nothing, My.Resources.MediaResources.InvalidMediaIdText)

                Dim mediaItem = .ReadItem(mediaId, attributesStationId, additionalInfo, True, True)
                Return New ObjectResult(Of MediaItem)(mediaItem)
            End With
        End Function

        ''' <summary>
        ''' Set the extro of the specified item in the media database, using a specific position in the extro, or leaving the beginning of the outro if the line is beyond the duration of the audio.
        ''' </summary>
        ''' <param name="mediaId">The media identifier.</param>
        ''' <param name="extroTime">The intended 'extro time' in seconds, eg 42.4. This is the time that would be shown as remaining time when the audio is intended to end. The extro time can be negative, which would be the case for a short extro.</param>
        ''' <returns>BooleanResult.</returns>
        <HttpPost()>
        <System.Web.Http.Authorize()>
        <AuthorizeByApiKey(NeedsWritePermission:=True)>
        Public Function SetItemExtroExact(ByVal mediaId As Integer,
                                          ByVal extroTime As Double) As Common6.BooleanResult

            Debug.EnterMethod2($"mediaId: {mediaId}, extroTime: {extroTime.ToString}")
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "SetItemExtroExact")

            If Application?.MyriadDatabase Is Nothing Then Debug.ExitMethod2("No open database") : Return New BooleanResult(False, My.Resources.DatabaseResources.NoDatabaseOpenText)
            With Application.MyriadDatabase.Media
                If Not .IsMediaIdValid(mediaId) Then Debug.ExitMethod2("Invalid mediaId") : Return New BooleanResult(False, My.Resources.MediaResources.InvalidMediaIdText)

                Dim item = .ReadItem(mediaId, True)
                If item Is Nothing Then Debug.ExitMethod2("MediaItem is null") : Return New BooleanResult(False, My.Resources.PlayoutStringResources.MediaItemCouldNotBeReadText)

                With item
                    ' The extro bounds come from MediaLength, so an item without a duration is
                    ' rejected here rather than given an extro.
                    If Not .HasLength Then Debug.ExitMethod2("MediaItem was empty or does not contain a duration") : Return New BooleanResult(False, My.Resources.PlayoutStringResources.MediaItemEmptyText)

                    ' The value is taken as an absolute position, not relative to
                    ' MediaLength.Start, and is passed to ToRange with MediaLength.Start and End
                    ' as limits; for example, 42.4 becomes 00:00:42.400. TimeSpan.FromSeconds
                    ' throws for NaN or for values beyond TimeSpan's range, so such input fails
                    ' before anything is written.
                    Dim extroStart = ToRange(TimeSpan.FromSeconds(extroTime), .MediaLength.Start, .MediaLength.End)
                    ' The extro always ends at MediaLength.End; only its start comes from the
                    ' request.
                    .Extro.SetStartAndEnd(extroStart, .MediaLength.End)
                    ' This is called after the extro change and before WriteItem, so whatever
                    ' CheckTimings adjusts is what gets stored.
                    .CheckTimings()
                End With
                Dim result = .WriteItem(item, Nothing, MyriadMedia.WriteMediaItemFlags.Default)
                Debug.ExitMethod2($"result: {result.ToString()}")
                Return New BooleanResult(result)
            End With
        End Function

        ''' <summary>
        ''' Set the extro of the specified item in the media database, using a position that has an offset of a specified number of seconds from the end, or the beginning of the extro if the end of the audio is shorter than the offset.
        ''' </summary>
        ''' <param name="mediaId">The ID of the media item to be adjusted.</param>
        ''' <param name="extroOffset">The extro offset from the end of the audio, in seconds, eg 1.42</param>
        ''' <returns>BooleanResult.</returns>
        <HttpPost()>
        <System.Web.Http.Authorize()>
        <AuthorizeByApiKey(NeedsWritePermission:=True)>
        Public Function SetItemExtroRelative(ByVal mediaId As Integer,
                                             ByVal extroOffset As Double) As Common6.BooleanResult

            Debug.EnterMethod2($"mediaId: {mediaId}, extroOffset: {extroOffset}")
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "SetItemExtroRelative")

            If Application?.MyriadDatabase Is Nothing Then Debug.ExitMethod2("No open database") : Return New BooleanResult(False, My.Resources.DatabaseResources.NoDatabaseOpenText)
            With Application.MyriadDatabase.Media
                If Not .IsMediaIdValid(mediaId) Then Debug.ExitMethod2("Invalid mediaId") : Return New BooleanResult(False, My.Resources.MediaResources.InvalidMediaIdText)

                Dim item = .ReadItem(mediaId, True)
                If item Is Nothing Then Debug.ExitMethod2("MediaItem is null") : Return New BooleanResult(False, My.Resources.PlayoutStringResources.MediaItemCouldNotBeReadText)

                With item
                    If Not .HasLength Then Debug.ExitMethod2("MediaItem was empty or does not contain a duration") : Return New BooleanResult(False, My.Resources.PlayoutStringResources.MediaItemEmptyText)

                    ' This counts back from the end of the audio. For example, MediaLength.End at
                    ' 3:00 and extroOffset 1.42 gives 2:58.580. A negative offset gives a value
                    ' past End, which is passed to ToRange with End as the upper limit.
                    Dim extroStart = ToRange(.MediaLength.End.Subtract(TimeSpan.FromSeconds(extroOffset)), .MediaLength.Start, .MediaLength.End)
                    .Extro.SetStartAndEnd(extroStart, .MediaLength.End)
                    .CheckTimings()
                End With
                Dim result = .WriteItem(item, Nothing, MyriadMedia.WriteMediaItemFlags.Default)
                Debug.ExitMethod2($"result: {result.ToString()}")
                Return New BooleanResult(result)
            End With
        End Function

        ''' <summary>
        ''' This is the request body for SetItemTitling. Any property left as Nothing leaves the
        ''' matching stored value unchanged.
        ''' </summary>
        Public Class SetItemMetadataParams
#Region "Properties"

            Public Property ItemTitle As String

            Public Property Artists As List(Of String)

            Public Property ItemDescription As String

            Public Property DisplayAs As String

            Public Property DisplayBy As String

#End Region 'Properties
        End Class

        ''' <summary>
        ''' Sets the titling metadata of the specified media item.
        ''' </summary>
        ''' <param name="mediaId">The ID of the media item to be adjusted.</param>
        ''' <param name="params">This API uses a custom structure, representing the attributes that can be set by this API. Attributes that are not specified or are null will be ignored, other attributes are treated as intended to be set. These attributes are: ItemTitle, String, which must not be null, may be an empty string to remove any existing ItemTitle from the media item (using a null value for this parameter will leave the existing ItemTitle unchanged); Artists, List of String, which must not be null, may be an empty list to remove all existing artists from the media item (using a null value for this parameter will leave the existing list of artists unchanged). Each String represents the name of one of the artists. If the artist does not already exist, it will be created. If the artist already exists for the same song, no action is taken; ItemDescription, String, which must not be null, may be an empty string to remove any item description; DisplayAs, String, which must not be null, may be an empty string to remove any displayAs data; DisplayBy, String, which must not be null, may be an empty string to remove any displayBy data.</param>
        ''' <returns>BooleanResult.</returns>
        <HttpPost()>
        <System.Web.Http.Authorize()>
        <AuthorizeByApiKey(NeedsWritePermission:=True)>
        Public Function SetItemTitling(ByVal mediaId As Integer, ByVal params As SetItemMetadataParams) As Common6.BooleanResult

            Debug.EnterMethod2($"mediaId: {mediaId}")
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "SetItemTitling")

            ' This is checked before the database, so a missing request body is rejected even with
            ' no database open. The call has already been counted above.
            If params Is Nothing Then Debug.ExitMethod2("No params") : Return New BooleanResult(False, My.Resources.DatabaseResources.NoParamsSuppliedText)

            If Application?.MyriadDatabase Is Nothing Then Debug.ExitMethod2("No open database") : Return New BooleanResult(False, My.Resources.DatabaseResources.NoDatabaseOpenText)

            With Application.MyriadDatabase.Media
                If Not .IsMediaIdValid(mediaId) Then Debug.ExitMethod2("Invalid mediaId") : Return New BooleanResult(False, My.Resources.MediaResources.InvalidMediaIdText)

                Dim item = .ReadItem(mediaId, True)
                If item Is Nothing Then Debug.ExitMethod2("MediaItem is null") : Return New BooleanResult(False, My.Resources.PlayoutStringResources.MediaItemCouldNotBeReadText)

                ' In Visual Basic, Nothing = "" is True, so the IsNot Nothing guard keeps an
                ' omitted title apart from an empty one. An omitted title leaves the stored title
                ' unchanged, and an empty one is rejected. A whitespace-only title passes here and
                ' is handled by the Trim and the untitled fallback below.
                If params.ItemTitle IsNot Nothing AndAlso params.ItemTitle = "" Then
                    Debug.ExitMethod2("ItemTitle cannot be an empty string")
                    Return New BooleanResult(False, My.Resources.PlayoutStringResources.ItemtitleCannotBeAnEmptyStringOmitThisFieldToLeaveExistingItemtitleInPlaceText)
                End If

                With item
                    ' A negative TotalLength is reset to zero and written back, whereas
                    ' SetItemType rejects such an item.
                    If .TotalLength < TimeSpan.Zero Then .TotalLength = TimeSpan.Zero

                    ' A Nothing title compares as "" and so is not greater, which keeps Trim from
                    ' being called on Nothing. For example, "  Intro " is stored as "Intro".
                    If params.ItemTitle > "" Then .ItemTitle = params.ItemTitle.Trim

                    ' This runs whether or not the request touched the title, so an item whose
                    ' stored title is blank is written back with the UntitledText resource in
                    ' angle brackets. A title of "   " also ends up here after trimming.
                    If String.IsNullOrWhiteSpace(.ItemTitle) Then .ItemTitle = "<" & My.Resources.DatabaseResources.UntitledText & ">"

                    ' Nothing keeps the stored artists, and an empty list clears them all. Names
                    ' are passed to AddArtist as sent, without the Trim applied to the other text
                    ' fields.
                    If params.Artists IsNot Nothing Then
                        .Artists.Clear()
                        For Each artist As String In params.Artists
                            .AddArtist(0, artist)
                        Next
                    End If

                    ' Nothing keeps the stored value, while an empty or whitespace-only string is
                    ' trimmed to "" and so clears it. DisplayAs and DisplayBy below follow the
                    ' same rule.
                    If params.ItemDescription IsNot Nothing Then .ItemDescription = params.ItemDescription.Trim

                    If params.DisplayAs IsNot Nothing Then .DisplayAs = params.DisplayAs.Trim

                    If params.DisplayBy IsNot Nothing Then .DisplayBy = params.DisplayBy.Trim

                End With
                Dim result = .WriteItem(item, Nothing, MyriadMedia.WriteMediaItemFlags.Default)
                Debug.ExitMethod2($"result: {result.ToString()}")
                Return New BooleanResult(result)
            End With
        End Function

        ''' <summary>
        ''' Sets the type of the media item.
        ''' </summary>
        ''' <param name="mediaId">The ID of the media item to be modified.</param>
        ''' <param name="newItemType">Item as type should be one of Advertising, Jingle or Clean</param>
        ''' <param name="isSweeper">Should only be made true for Jingles, and should otherwise be omitted or false</param>
        ''' <returns>BooleanResult.</returns>
        <HttpPost()>
        <System.Web.Http.Authorize()>
        <AuthorizeByApiKey(NeedsWritePermission:=True)>
        Public Function SetItemType(ByVal mediaId As Integer,
                                    ByVal newItemType As MediaItemTypes,
                                    Optional ByVal isSweeper As Boolean? = Nothing) As Common6.BooleanResult

            Debug.EnterMethod2($"mediaId: {mediaId}, newItemType: {newItemType.ToString}")
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "SetItemType")
            ' This is a second counter per type, for example "SetItemType.Jingle", kept alongside
            ' the overall SetItemType count.
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "SetItemType." & newItemType.ToString)

            If Application?.MyriadDatabase Is Nothing Then Debug.ExitMethod2("No open database") : Return New BooleanResult(False, My.Resources.DatabaseResources.NoDatabaseOpenText)
            With Application.MyriadDatabase.Media
                If Not .IsMediaIdValid(mediaId) Then Debug.ExitMethod2("Invalid mediaId") : Return New BooleanResult(False, My.Resources.MediaResources.InvalidMediaIdText)

                Dim item = .ReadItem(mediaId, True)
                If item Is Nothing Then Debug.ExitMethod2("MediaItem is null") : Return New BooleanResult(False, My.Resources.PlayoutStringResources.MediaItemCouldNotBeReadText)

                With item
                    ' Only a negative TotalLength is rejected; zero passes. SetItemTitling instead
                    ' resets a negative length to zero.
                    If .TotalLength < TimeSpan.Zero Then Debug.ExitMethod2("MediaItem was empty") : Return New BooleanResult(False, My.Resources.PlayoutStringResources.MediaItemEmptyText)

                    .ItemType = newItemType
                    ' Only a supplied isSweeper changes the flag; when it is omitted the stored
                    ' value is kept, whatever newItemType is.
                    If isSweeper IsNot Nothing Then .IsSweeper = isSweeper.Value
                End With
                Dim result = .WriteItem(item, Nothing, MyriadMedia.WriteMediaItemFlags.Default)
                Debug.ExitMethod2($"result: {result.ToString()}")
                Return New BooleanResult(result)
            End With
        End Function

        ''' <summary>
        ''' Reads the specified items from the media database. Misssing/invalid items will not be returned. Order not guaranteed. Amalgamates RecommendedAttributes. See note under 'Returns'.
        ''' </summary>
        ''' <param name="mediaId">Integer, containing the ID of the items to return. Any ids in the requested list that are missing or invalid will not be returned.</param>
        ''' <param name="attributesStationId">Optional, used only to optimise the reading of Recommended rules for random items; random items will be populated with random metadata based on the station's selection of attribute items. If attributes have already been read and stored in the attributes code, and if the stationId of that store is the same as the value attributesStationId, then those attributes will be used to resolve random metadata rather than creating a new store, which will be a very small performance saving. This is only done if the recommendedAttributes flag is set to false, otherwise a new attributes store is always read.</param>
        ''' <param name="additionalInfo">Optional. Currently supports <see cref="MediaItemAdditionalInfoEnum.SongAssociationsUsageInPlaysTableLastYear"/> and <see cref="MediaItemAdditionalInfoEnum.SpinCount"/>.</param>
        ''' <returns>On success, Data contains media items corresponding to the requested list. If any requested item cannot be read but others can, the response will be Success, but the unavailable item/s will not be listed.</returns>
        ''' <remarks>Response is success only if the list contains at least one valid item. If 1000 or more items are returned requested, this may cause performance issues - 1000 items is  default limit which can be changed in configuration. If it takes longer than the configured timeout to return the requested items, this may lead to failure (may depend on computer performance)</remarks>
        <HttpGet()>
        <System.Web.Http.Authorize()>
        <AuthorizeByApiKey(NeedsWritePermission:=False)>
        Public Async Function ReadItems(<FromUri()> mediaId As List(Of Integer),
                                        Optional ByVal attributesStationId As Integer = 0,
                                        Optional ByVal additionalInfo As MediaItemAdditionalInfoEnum = Nothing) As Task(Of ObjectResult(Of MediaItems))
            If Application?.MyriadDatabase Is Nothing Then Return New ObjectResult(Of MediaItems)(Nothing, My.Resources.DatabaseResources.NoDatabaseOpenText)

            If mediaId Is Nothing OrElse mediaId.Count = 0 Then Return New ObjectResult(Of MediaItems)(Nothing, My.Resources.DatabaseResources.NoMediaIdsSpecifiedText)

            ' This is counted only after the database and empty-list checks, so those rejections
            ' are not recorded. The other actions count before any check.
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "ReadItems")

            ' More than 1000 IDs is rejected and exactly 1000 passes. Repeated IDs count toward
            ' the limit.
            If mediaId.Count > 1000 Then Return New ObjectResult(Of MediaItems)(Nothing, My.Resources.PlayoutStringResources.CanOnlyRequest1000MediaItemsInSingleRequestText)

            ' ReadItemsAsync already returns an ObjectResult, so its result is returned as is,
            ' without wrapping.
            Return Await Application.MyriadDatabase.Media.ReadItemsAsync(mediaId, attributesStationId, False, additionalInfo)
        End Function

        ''' <summary>
        ''' Read a range of items from the media database.  Order guaranteed. Amalgamates RecommendedAttributes. See note under 'returns'.
        ''' </summary>
        ''' <param name="firstMediaId">Integer, containing the ID of the start item to return.</param>
        ''' <param name="lastMediaId">Integer, containing the ID of the last item to return.</param>
        ''' <param name="attributesStationId">Optional, used only to optimise the reading of Recommended rules for random items; random items will be populated with random metadata based on the station's selection of attribute items. If attributes have already been read and stored in the attributes code, and if the stationId of that store is the same as the value attributesStationId, then those attributes will be used to resolve random metadata rather than creating a new store, which will be a very small performance saving. This is only done if the recommendedAttributes flag is set to false, otherwise a new attributes store is always read.</param>
        ''' <returns>On success, Data contains the requested items, all items in the range are returned, missing/invalid ids are treated as empty items and will be included.</returns>
        ''' <remarks>Response is success only if the range contains at least one valid item. If more than 1000 items are requested, this may cause  performance issues - 1000 items is  default limit which can be changed in configuration. If it takes longer than the configured timeout to return the requested items, this may lead to failure (may depend on computer performance)</remarks>
        <HttpGet()>
        <System.Web.Http.Authorize()>
        <AuthorizeByApiKey(NeedsWritePermission:=False)>
        Public Async Function ReadItemsInRange(ByVal firstMediaId As Integer,
                                               ByVal lastMediaId As Integer,
                                               Optional ByVal attributesStationId As Integer = 0,
                                               Optional ByVal additionalInfo As MediaItemAdditionalInfoEnum = Nothing) As Task(Of ObjectResult(Of MediaItems))
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "ReadItemsInRange")

            If Application?.MyriadDatabase Is Nothing Then Return New ObjectResult(Of MediaItems)(Nothing, My.Resources.DatabaseResources.NoDatabaseOpenText)

            With Application.MyriadDatabase.Media
                If Not .IsMediaIdValid(firstMediaId) Then Return New ObjectResult(Of MediaItems)(Nothing, My.Resources.PlayoutStringResources.InvalidFirstmediaidText)

                If Not .IsMediaIdValid(lastMediaId) Then Return New ObjectResult(Of MediaItems)(Nothing, My.Resources.PlayoutStringResources.InvalidLastmediaidText)

                ' Equal IDs pass, which asks for a single-ID range.
                If lastMediaId < firstMediaId Then Return New ObjectResult(Of MediaItems)(Nothing, My.Resources.PlayoutStringResources.StartmediaidCannotBeHigherThanLastmediaidText)

                ' The limit is on the difference of the IDs: 1 to 1001 (difference 1000) passes,
                ' and 1 to 1002 is rejected. It runs after the validity and order checks, so the
                ' difference is never negative here.
                If lastMediaId - firstMediaId > 1000 Then Return New ObjectResult(Of MediaItems)(Nothing, My.Resources.PlayoutStringResources.CanOnlyRequest1000MediaItemsInSingleRequestText)

                Dim i = Await .ReadItemsRangeAsync(firstMediaId, lastMediaId, attributesStationId, False, additionalInfo, True)
                Return New ObjectResult(Of MediaItems)(i)
            End With
        End Function

#End Region 'Methods

#Region "Fields"

        ''' <summary>
        ''' This is set only on SharedInstance, so read it through SharedInstance, not Me.
        ''' </summary>
        Friend SharedMetrics As ObjectWatcher
        ''' <summary>
        ''' Built once through the Boolean constructor. It is the only instance whose SharedMetrics
        ''' is set, so every action counts calls through SharedInstance rather than Me; instances
        ''' made with the parameterless constructor leave SharedMetrics as Nothing.
        ''' </summary>
        Private Shared ReadOnly SharedInstance As New MediaController(True)

#End Region 'Fields

    End Class 'MediaController
End Namespace 'GaldeLio.MyriadPlayout6d.Connections.Api
