' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the media
' library members the remote edit server's media pieces (part 005) call -- items read, found and
' reserved, artists and titles, decks, images, ranges, custom fields,
' statistics, change lists and restores of deleted items. No SQL Server runs here: what callers write is kept in memory (beside
' the items that NewsMediaClient.vb keeps) and read back; what nothing wrote reads as empty. The pool
' (PromoOnly) and music (ILM) services and the transport-file format are not reachable here: those
' calls fail saying so. No audio is converted.
Imports System.Collections.Concurrent
Imports System.Data.SqlClient
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6.FutureMoves
Imports GaldeLio.MyriadDatabaseCore6.Packets
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadMedia

        Private Const ServiceNotReachableText As String = "The service cannot be reached from here."

        Private ReadOnly _Artists As New ConcurrentDictionary(Of Integer, String)
        Private ReadOnly _ItemTitles As New ConcurrentDictionary(Of Integer, String)
        Private ReadOnly _Reserved As New ConcurrentDictionary(Of Integer, MediaItem.ItemStatusFlags)
        Private ReadOnly _ModifiedUtc As New ConcurrentDictionary(Of Integer, Date)
        Private Shared ReadOnly _Ranges As New ConcurrentDictionary(Of String, List(Of MediaRange))

        Private Shared ReadOnly _Stores As New Dictionary(Of String, MyriadMedia)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The database the media store belongs to.</summary>
        Public ReadOnly Property Database As MyriadDatabase

        ''' <summary>The media store of the database: one per database name, shared by every client that opens it in this process (as one SQL Server database would be).</summary>
        Friend Shared Function ForDatabase(database As MyriadDatabase) As MyriadMedia
            SyncLock _Stores
                Dim key = If(database?.DatabaseName, "")
                Dim media As MyriadMedia = Nothing
                If Not _Stores.TryGetValue(key, media) Then
                    media = New MyriadMedia With {._Database = database}
                    _Stores(key) = media
                End If
                Return media
            End SyncLock
        End Function

        Private Shared Function NextKey(Of T)(d As ConcurrentDictionary(Of Integer, T)) As Integer
            Return If(d.IsEmpty, 1, d.Keys.Max + 1)
        End Function

        Private Function AllItems() As List(Of MediaItem)
            Return _Items.Values.OrderBy(Function(i) i.MediaId).ToList
        End Function

        Private Sub Touch(mediaId As Integer)
            _ModifiedUtc(mediaId) = Date.UtcNow
        End Sub

#Region "Items"

        ''' <summary>The item, or a failed result when there is none.</summary>
        Public Function ReadItemAsync(mediaId As Integer) As Task(Of ObjectResult(Of MediaItem))
            Dim item = ReadItem(mediaId, True)
            Return Task.FromResult(If(item Is Nothing, New ObjectResult(Of MediaItem)(Nothing, $"Media item {mediaId} not found"), New ObjectResult(Of MediaItem)(item)))
        End Function

        Public Function ReadEntireItemAsync(mediaId As Integer) As Task(Of ObjectResult(Of MediaItem))
            Return ReadItemAsync(mediaId)
        End Function

        ''' <summary>The id of the item with the external reference; 0 when none has it.</summary>
        Public Function FindMediaIdByExternalReference(externalReference As String, silentMode As Boolean) As Integer
            If String.IsNullOrEmpty(externalReference) Then Return 0
            Return If(AllItems.FirstOrDefault(Function(i) String.Equals(i.ExternalReference, externalReference, StringComparison.OrdinalIgnoreCase))?.MediaId, 0)
        End Function

        Public Function FindMediaIdByExternalReferenceAsync(externalReference As String, silentMode As Boolean) As Task(Of Integer)
            Return Task.FromResult(FindMediaIdByExternalReference(externalReference, silentMode))
        End Function

        ''' <summary>The id of the item with the GUID (0 when none has it).</summary>
        Public Function FindMediaIdByGuidAsync(guid As Guid) As Task(Of IntegerResult)
            Return Task.FromResult(New IntegerResult(If(AllItems.FirstOrDefault(Function(i) i.Guid = guid AndAlso guid <> Guid.Empty)?.MediaId, 0)))
        End Function

        ''' <summary>The first free id for an item of the type (no id ranges per type are stored here, so from 1); -1 when there is none.</summary>
        Public Function FindFirstAvailableIdByItemType(itemType As MyriadItemTypes, isSweeper As Boolean, useReservationSystem As Boolean, silentMode As Boolean) As Integer
            Dim id = 1
            While _Items.ContainsKey(id) OrElse (useReservationSystem AndAlso _Reserved.ContainsKey(id))
                id += 1
            End While
            Return If(IsMediaIdValid(id), id, -1)
        End Function

        ''' <summary>Whether the media store has room for more audio: no storage quota is kept here, so it has.</summary>
        Public Function CheckHasAvailableMediaStorageAsync() As Task(Of Boolean)
            Return Task.FromResult(True)
        End Function

        ''' <summary>The item's status as stored (Nothing when there is no item and no reservation).</summary>
        Public Function ReadItemStatusAsync(mediaId As Integer, silentMode As Boolean) As Task(Of MediaItem)
            Dim item = ReadItem(mediaId, True)
            If item Is Nothing AndAlso _Reserved.ContainsKey(mediaId) Then item = New MediaItem With {.MediaId = mediaId, .ItemStatus = _Reserved(mediaId)}
            Return Task.FromResult(item)
        End Function

        ''' <summary>Holds the id for an import; False when an item or another reservation holds it.</summary>
        Public Function ReserveItemAsync(mediaId As Integer, Optional status As MediaItem.ItemStatusFlags = Nothing, Optional itemTitle As Object = Nothing, Optional itemType As Object = Nothing, Optional lengthTimeSpan As Object = Nothing, Optional stationId As Object = Nothing, Optional user As Object = Nothing, Optional silentMode As Boolean = False) As Task(Of Boolean)
            If _Items.ContainsKey(mediaId) Then Return Task.FromResult(False)
            Return Task.FromResult(_Reserved.TryAdd(mediaId, status))
        End Function

        Public Function ReleaseReservedItemAsync(mediaId As Integer, silentMode As Boolean) As Task(Of Boolean)
            Dim status As MediaItem.ItemStatusFlags
            Return Task.FromResult(_Reserved.TryRemove(mediaId, status))
        End Function

        ''' <summary>Removes the item's audio (its file), keeping the item.</summary>
        Public Function RemoveItemContentAsync(mediaId As Integer) As Task(Of BooleanResult)
            Dim item = StoredItem(mediaId)
            If item Is Nothing Then Return Task.FromResult(New BooleanResult(False, $"Media item {mediaId} not found"))
            item.OriginalMediaLocation = ""
            item.MediaLocation = ""
            item.LocalContentExists = False
            Touch(mediaId)
            Return Task.FromResult(New BooleanResult(True))
        End Function

        ''' <summary>Takes the file as the item's audio (the file is recorded, not converted).</summary>
        Public Function ReplaceMediaItemAudioAsync(item As MediaItem, fileName As String, params As ImportMediaFileParams, keepMarkers As Boolean, keepLevels As Boolean, silentMode As Boolean) As Task(Of BooleanResult)
            If item Is Nothing Then Return Task.FromResult(New BooleanResult(False, "No media item"))
            If Not IO.File.Exists(fileName) Then Return Task.FromResult(New BooleanResult(False, $"{fileName} not found"))
            item.OriginalMediaLocation = fileName
            WriteItem(item, MediaItemAdditionalInfoEnum.None, WriteMediaItemFlags.None)
            Touch(item.MediaId)
            Return Task.FromResult(New BooleanResult(True))
        End Function

        ''' <summary>Puts the version of the source item deleted at the time back at the destination id (in place of any item there).</summary>
        Public Function RestorePreviousVersionAsync(sourceMediaId As Integer, destMediaId As Integer, deletedDateUtc As Date, progress As Object) As Task(Of BooleanResult)
            Dim version As MediaItem
            SyncLock _PreviousVersions
                version = _PreviousVersions.FirstOrDefault(Function(i) i.MediaId = sourceMediaId AndAlso i.DeleteDateTime.Value.ToUniversalTime = deletedDateUtc)
                If version Is Nothing Then Return Task.FromResult(New BooleanResult(False, $"No version of media item {sourceMediaId} deleted at {deletedDateUtc:u} is kept."))
                _PreviousVersions.Remove(version)
            End SyncLock
            version.MediaId = destMediaId
            version.DeleteDateTime = Nothing
            WriteItem(version, MediaItemAdditionalInfoEnum.None, WriteMediaItemFlags.None)
            Return Task.FromResult(New BooleanResult(True))
        End Function

        ''' <summary>Empties the recycle bin: the deleted items kept are removed for good.</summary>
        Public Function CleanupMediaRecycleFolderAsync(includeCloud As Boolean, silentMode As Boolean) As Task(Of Boolean)
            SyncLock _PreviousVersions
                _PreviousVersions.Clear()
            End SyncLock
            Return Task.FromResult(True)
        End Function

        ''' <summary>The items' count and their total length.</summary>
        Public Function ReadMediaStatisticsAsync(fullDetails As Boolean) As Task(Of ObjectResult(Of MediaStatistics))
            Return Task.FromResult(New ObjectResult(Of MediaStatistics)(New MediaStatistics With {.TotalItems = _Items.Count}))
        End Function

        Public Function ReadTotalMediaDurationAsync(includeRecycledMedia As Boolean) As Task(Of TimeSpanResult)
            Dim total = TimeSpan.Zero
            For Each i In _Items.Values
                If i.MediaLength IsNot Nothing Then total += i.MediaLength.Length
            Next
            Return Task.FromResult(New TimeSpanResult(total))
        End Function

        Private Function ModifiedResults(items As IEnumerable(Of MediaItem)) As ObjectResult(Of List(Of MediaItemsModifiedSinceResult))
            Return New ObjectResult(Of List(Of MediaItemsModifiedSinceResult))(items.Select(Function(i) New MediaItemsModifiedSinceResult With {
                .MediaId = i.MediaId, .LastModifiedUtc = If(_ModifiedUtc.ContainsKey(i.MediaId), _ModifiedUtc(i.MediaId), i.LastModifiedDateTime?.ToUniversalTime)}).ToList)
        End Function

        Public Function ReadItemsModifiedAsync(mediaIds As List(Of Integer)) As Task(Of ObjectResult(Of List(Of MediaItemsModifiedSinceResult)))
            Return Task.FromResult(ModifiedResults(AllItems.Where(Function(i) mediaIds IsNot Nothing AndAlso mediaIds.Contains(i.MediaId))))
        End Function

        Public Function ReadItemsModifiedByRangeAsync(startMediaId As Integer, endMediaId As Integer) As Task(Of ObjectResult(Of List(Of MediaItemsModifiedSinceResult)))
            Return Task.FromResult(ModifiedResults(AllItems.Where(Function(i) i.MediaId >= startMediaId AndAlso i.MediaId <= endMediaId)))
        End Function

        ''' <summary>The items changed since the time (all when none is given), in the range when one is given.</summary>
        Public Function ReadItemsModifiedSinceAsync(modifiedSinceUtc As Date?, startMediaId As Integer?, endMediaId As Integer?) As Task(Of ObjectResult(Of List(Of MediaItemsModifiedSinceResult)))
            Dim all = ModifiedResults(AllItems.Where(Function(i) (Not startMediaId.HasValue OrElse i.MediaId >= startMediaId.Value) AndAlso (Not endMediaId.HasValue OrElse i.MediaId <= endMediaId.Value)))
            If modifiedSinceUtc.HasValue Then all.Result.RemoveAll(Function(r) Not r.LastModifiedUtc.HasValue OrElse r.LastModifiedUtc.Value < modifiedSinceUtc.Value)
            Return Task.FromResult(all)
        End Function

        ''' <summary>Items whose title or artists hold the search text (all items for an empty text).</summary>
        Public Function QuickSearchMediaAsync(stationId As Integer, params As Media.QuickSearchMediaParams) As Task(Of Media.QuickSearchResults)
            Dim text = If(params?.SearchText, "")
            Dim found = AllItems.Where(Function(i) text = "" OrElse If(i.ItemTitle, "").IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                           i.Artists.Any(Function(a) If(a.ArtistName, "").IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0))
            If params IsNot Nothing AndAlso params.MaxResults > 0 Then found = found.Take(params.MaxResults)
            Dim result As New Media.QuickSearchResults
            result.Items.AddRange(found)
            Return Task.FromResult(result)
        End Function

#End Region

#Region "Artists and titles"

        Private Function ArtistInUse(artistId As Integer) As Boolean
            Return _Items.Values.Any(Function(i) i.Artists.Any(Function(a) a.ArtistId = artistId))
        End Function

        Private Function ItemTitleInUse(itemTitleId As Integer) As Boolean
            Return _Items.Values.Any(Function(i) i.ItemTitleId = itemTitleId)
        End Function

        Private Shared Function InUseFilter(inUse As Boolean, which As MediaFieldInUseEnum) As Boolean
            Return which = MediaFieldInUseEnum.All OrElse (which = MediaFieldInUseEnum.InUse) = inUse
        End Function

        ''' <summary>The id of the artist of that name, added when there is none.</summary>
        Public Function ReadOrInsertArtistNameAsync(artistName As String) As Task(Of IntegerResult)
            If String.IsNullOrWhiteSpace(artistName) Then Return Task.FromResult(New IntegerResult(0, "No artist name"))
            SyncLock _Artists
                Dim existing = _Artists.FirstOrDefault(Function(a) String.Equals(a.Value, artistName, StringComparison.OrdinalIgnoreCase))
                If existing.Key > 0 Then Return Task.FromResult(New IntegerResult(existing.Key))
                Dim id = NextKey(_Artists)
                _Artists(id) = artistName
                Return Task.FromResult(New IntegerResult(id))
            End SyncLock
        End Function

        Public Function ReadAllArtistsAsync(isInUse As MediaFieldInUseEnum) As Task(Of ObjectResult(Of List(Of ArtistInfo)))
            Return Task.FromResult(New ObjectResult(Of List(Of ArtistInfo))(_Artists.OrderBy(Function(a) a.Value).Where(Function(a) InUseFilter(ArtistInUse(a.Key), isInUse)).
                Select(Function(a) New ArtistInfo With {.ArtistId = a.Key, .ArtistName = a.Value}).ToList))
        End Function

        Public Function ReadIsArtistInUseAsync(artistId As Integer) As Task(Of BooleanResult)
            Return Task.FromResult(New BooleanResult(ArtistInUse(artistId)))
        End Function

        ''' <summary>Renames the artist, in the list and on the items that carry it.</summary>
        Public Function RenameArtistAsync(info As ArtistInfo) As Task(Of BooleanResult)
            If info Is Nothing OrElse Not _Artists.ContainsKey(info.ArtistId) Then Return Task.FromResult(New BooleanResult(False, "Artist not found"))
            _Artists(info.ArtistId) = info.ArtistName
            For Each a In _Items.Values.SelectMany(Function(i) i.Artists).Where(Function(x) x.ArtistId = info.ArtistId)
                a.ArtistName = info.ArtistName
            Next
            Return Task.FromResult(New BooleanResult(True))
        End Function

        ''' <summary>Deletes an artist that no item carries.</summary>
        Public Function DeleteArtistAsync(artistId As Integer, artistName As String) As Task(Of BooleanResult)
            If ArtistInUse(artistId) Then Return Task.FromResult(New BooleanResult(False, $"Artist {artistName} is in use"))
            Dim name As String = Nothing
            Return Task.FromResult(New BooleanResult(_Artists.TryRemove(artistId, name)))
        End Function

        Public Function DeleteAllUnusedArtistsAsync() As Task(Of IntegerResult)
            Return Task.FromResult(New IntegerResult(RemoveUnused(_Artists, AddressOf ArtistInUse)))
        End Function

        ''' <summary>Removes the names no item carries; how many were removed.</summary>
        Private Shared Function RemoveUnused(names As ConcurrentDictionary(Of Integer, String), inUse As Func(Of Integer, Boolean)) As Integer
            Dim unused = names.Keys.Where(Function(id) Not inUse(id)).ToList
            Dim name As String = Nothing
            For Each id In unused
                names.TryRemove(id, name)
            Next
            Return unused.Count
        End Function

        ''' <summary>Puts the destination artist on the items of the others and deletes them; the number of items changed.</summary>
        Public Function MergeArtistsAsync(artistIds As List(Of ArtistInfo), destinationArtistInfo As ArtistInfo) As Task(Of IntegerResult)
            If destinationArtistInfo Is Nothing OrElse artistIds Is Nothing Then Return Task.FromResult(New IntegerResult(0, "No artists to merge"))
            Dim ids = artistIds.Select(Function(a) a.ArtistId).Where(Function(id) id <> destinationArtistInfo.ArtistId).ToList
            Dim changed = 0
            For Each item In _Items.Values
                Dim hits = item.Artists.Where(Function(a) ids.Contains(a.ArtistId)).ToList
                If hits.Count = 0 Then Continue For
                item.Artists.RemoveAll(Function(a) ids.Contains(a.ArtistId))
                If Not item.Artists.Any(Function(a) a.ArtistId = destinationArtistInfo.ArtistId) Then item.Artists.Add(New ArtistInfo With {.ArtistId = destinationArtistInfo.ArtistId, .ArtistName = destinationArtistInfo.ArtistName})
                Touch(item.MediaId)
                changed += 1
            Next
            Dim name As String = Nothing
            For Each id In ids
                _Artists.TryRemove(id, name)
            Next
            Return Task.FromResult(New IntegerResult(changed))
        End Function

        Public Function ReadItemsByArtistAsync(artistId As Integer) As Task(Of ObjectResult(Of MediaItems))
            Dim result As New MediaItems
            result.AddRange(AllItems.Where(Function(i) i.Artists.Any(Function(a) a.ArtistId = artistId)))
            Return Task.FromResult(New ObjectResult(Of MediaItems)(result))
        End Function

        ''' <summary>The id of the title, added when there is none.</summary>
        Public Function ReadOrInsertItemTitleAsync(itemTitle As String, silentMode As Boolean) As Task(Of Integer)
            If String.IsNullOrWhiteSpace(itemTitle) Then Return Task.FromResult(0)
            SyncLock _ItemTitles
                Dim existing = _ItemTitles.FirstOrDefault(Function(t) String.Equals(t.Value, itemTitle, StringComparison.OrdinalIgnoreCase))
                If existing.Key > 0 Then Return Task.FromResult(existing.Key)
                Dim id = NextKey(_ItemTitles)
                _ItemTitles(id) = itemTitle
                Return Task.FromResult(id)
            End SyncLock
        End Function

        Public Function ReadAllItemTitlesAsync(isInUse As MediaFieldInUseEnum) As Task(Of ObjectResult(Of List(Of ItemTitleInfo)))
            Return Task.FromResult(New ObjectResult(Of List(Of ItemTitleInfo))(_ItemTitles.OrderBy(Function(t) t.Value).Where(Function(t) InUseFilter(ItemTitleInUse(t.Key), isInUse)).
                Select(Function(t) New ItemTitleInfo With {.ItemTitleId = t.Key, .ItemTitle = t.Value}).ToList))
        End Function

        Public Function ReadIsItemTitleInUseAsync(itemTitleId As Integer) As Task(Of BooleanResult)
            Return Task.FromResult(New BooleanResult(ItemTitleInUse(itemTitleId)))
        End Function

        ''' <summary>Renames the title, in the list and on the items that carry it.</summary>
        Public Function RenameItemTitleAsync(info As ItemTitleInfo) As Task(Of BooleanResult)
            If info Is Nothing OrElse Not _ItemTitles.ContainsKey(info.ItemTitleId) Then Return Task.FromResult(New BooleanResult(False, "Title not found"))
            _ItemTitles(info.ItemTitleId) = info.ItemTitle
            For Each i In _Items.Values.Where(Function(x) x.ItemTitleId = info.ItemTitleId)
                i.ItemTitle = info.ItemTitle
            Next
            Return Task.FromResult(New BooleanResult(True))
        End Function

        Public Function DeleteItemTitleAsync(itemTitleId As Integer) As Task(Of BooleanResult)
            If ItemTitleInUse(itemTitleId) Then Return Task.FromResult(New BooleanResult(False, "The title is in use"))
            Dim title As String = Nothing
            Return Task.FromResult(New BooleanResult(_ItemTitles.TryRemove(itemTitleId, title)))
        End Function

        Public Function DeleteAllUnusedItemTitlesAsync() As Task(Of IntegerResult)
            Return Task.FromResult(New IntegerResult(RemoveUnused(_ItemTitles, AddressOf ItemTitleInUse)))
        End Function

        ''' <summary>Gives the items of the other titles the destination title and deletes them; the number of items changed.</summary>
        Public Function MergeItemTitlesAsync(itemTitleIds As List(Of ItemTitleInfo), destinationItemTitleInfo As ItemTitleInfo) As Task(Of IntegerResult)
            If destinationItemTitleInfo Is Nothing OrElse itemTitleIds Is Nothing Then Return Task.FromResult(New IntegerResult(0, "No titles to merge"))
            Dim ids = itemTitleIds.Select(Function(t) t.ItemTitleId).Where(Function(id) id <> destinationItemTitleInfo.ItemTitleId).ToList
            Dim changed = 0
            For Each i In _Items.Values.Where(Function(x) ids.Contains(x.ItemTitleId))
                i.ItemTitleId = destinationItemTitleInfo.ItemTitleId
                i.ItemTitle = destinationItemTitleInfo.ItemTitle
                Touch(i.MediaId)
                changed += 1
            Next
            Dim title As String = Nothing
            For Each id In ids
                _ItemTitles.TryRemove(id, title)
            Next
            Return Task.FromResult(New IntegerResult(changed))
        End Function

        Public Function ReadItemsByItemTitleAsync(itemTitleId As Integer) As Task(Of ObjectResult(Of MediaItems))
            Dim result As New MediaItems
            result.AddRange(AllItems.Where(Function(i) i.ItemTitleId = itemTitleId))
            Return Task.FromResult(New ObjectResult(Of MediaItems)(result))
        End Function

#End Region

#Region "Decks"

        ''' <summary>Puts the item in the category (its first category attribute at the station).</summary>
        Public Function AddItemToDeckAsync(mediaId As Integer, stationId As Integer, newCategoryNumber As Integer, action As AddItemToDeckActionEnum, moveFromCategoryNumber As Integer) As Task(Of BooleanResult)
            Dim item = StoredItem(mediaId)
            If item Is Nothing Then Return Task.FromResult(New BooleanResult(False, $"Media item {mediaId} not found"))
            item.SetFirstAttribute(stationId, AttributeTypeInfo.AttributesTypeEnum.Category, newCategoryNumber)
            Touch(mediaId)
            Return Task.FromResult(New BooleanResult(True))
        End Function

        ''' <summary>Makes the item's type and category at the station the ones required.</summary>
        Public Function EnsureItemIsCorrectCategoryAsync(item As MediaItem, stationId As Integer, requiredItemType As MediaItemTypes, requiredCategory As Integer) As Task(Of BooleanResult)
            If item Is Nothing Then Return Task.FromResult(New BooleanResult(False, "No media item"))
            If requiredItemType <> MediaItemTypes.All Then item.ItemType = CType(requiredItemType, MyriadItemTypes)
            item.SetFirstAttribute(stationId, AttributeTypeInfo.AttributesTypeEnum.Category, requiredCategory)
            WriteItem(item, MediaItemAdditionalInfoEnum.None, WriteMediaItemFlags.None)
            Touch(item.MediaId)
            Return Task.FromResult(New BooleanResult(True))
        End Function

#End Region

#Region "Images, ranges, previews"

        ''' <summary>The file of the item's first image (of any kind here); "" when it has none.</summary>
        Public Function GetMediaItemImageFilename(mediaId As Integer, locationType As DataLocations.LocationTypeEnum, imageNumber As Integer, imageType As MediaImage.ImageTypeEnum) As String
            Dim images = ReadItemImages(mediaId, True)
            If images.Count = 0 Then Return ""
            Return If(images(Math.Min(Math.Max(imageNumber, 0), images.Count - 1)).Location, "")
        End Function

        ''' <summary>Removes the item's image at the place (1-based).</summary>
        Public Function RemoveItemImageAsync(mediaId As Integer, imageNumber As Integer, silentMode As Boolean) As Task(Of BooleanResult)
            Dim item = StoredItem(mediaId)
            If item Is Nothing OrElse imageNumber < 1 OrElse imageNumber > item.ImageLocations.Count Then Return Task.FromResult(New BooleanResult(False, "Image not found"))
            item.ImageLocations.RemoveAt(imageNumber - 1)
            Touch(mediaId)
            Return Task.FromResult(New BooleanResult(True))
        End Function

        ''' <summary>The ranges written for this database (WriteMediaRanges).</summary>
        Public Function ReadMediaRangesAsync() As Task(Of List(Of MediaRange))
            Dim ranges As List(Of MediaRange) = Nothing
            If _Ranges.TryGetValue(If(Database?.DatabaseName, ""), ranges) Then Return Task.FromResult(ranges.ToList)
            Return Task.FromResult(New List(Of MediaRange))
        End Function

        ''' <summary>Replaces the database's ranges (the connection names the database).</summary>
        Public Shared Function WriteMediaRanges(connection As SqlConnection, ranges As List(Of MediaRange)) As BooleanResult
            _Ranges(If(connection?.Database, "")) = If(ranges, New List(Of MediaRange)).ToList
            Return New BooleanResult(True)
        End Function

        ''' <summary>The preview file of an item's part in a format: a file in the temporary folder.</summary>
        Public Function GetPreviewFullFilename(mediaId As Integer, filePart As Object, format As Object) As String
            Return IO.Path.Combine(IO.Path.GetTempPath(), $"Preview{mediaId:000000}-{CInt(filePart)}-{CInt(format)}.mp3")
        End Function

        Public Function CheckPreviewFileExistsAndIsUpToDate(mediaId As Integer, filePart As Object, format As Object) As Boolean
            Return IO.File.Exists(GetPreviewFullFilename(mediaId, filePart, format))
        End Function

        ''' <summary>Transport files (the maker's format) are not written here.</summary>
        Public Function ExportTransportFileAsync(mediaId As Integer, fileName As String, params As ExportTransportFileParams, silentMode As Boolean) As Task(Of Boolean)
            Return Task.FromResult(False)
        End Function

#End Region

#Region "Pool and music services"

        Public Function RequestPoolTrackInfoAsync(poolTrackId As Integer) As Task(Of ObjectResult(Of PromoOnly.TrackListingBase))
            Return Task.FromResult(New ObjectResult(Of PromoOnly.TrackListingBase)(Nothing, ServiceNotReachableText))
        End Function

        Public Function RequestPoolLatestTracksByDatePagedAsync(startDate As Date?, page As Integer?, count As Integer?) As Task(Of ObjectResult(Of List(Of PromoOnly.TrackDay)))
            Return Task.FromResult(New ObjectResult(Of List(Of PromoOnly.TrackDay))(Nothing, ServiceNotReachableText))
        End Function

        Public Function RequestPoolQuickSearchAsync(query As String, params As PoolSearchParams) As Task(Of ObjectResult(Of PromoOnly.QuickSearchResponse))
            Return Task.FromResult(New ObjectResult(Of PromoOnly.QuickSearchResponse)(Nothing, ServiceNotReachableText))
        End Function

        Public Function GetPoolPreviewUrlAsync(titleId As Integer) As Task(Of StringResult)
            Return Task.FromResult(New StringResult With {.FailMessage = ServiceNotReachableText})
        End Function

        Public Function RequestIlmUserInfoAsync(cancellation As Threading.CancellationToken) As Task(Of ObjectResult(Of IlmClient.UserInfo))
            Return Task.FromResult(New ObjectResult(Of IlmClient.UserInfo)(Nothing, ServiceNotReachableText))
        End Function

        Public Function RequestIlmTrackInfoAsync(ilmId As IlmClient.IlmTrackIdentifier, cancellation As Threading.CancellationToken) As Task(Of ObjectResult(Of IlmClient.AssetsResultDto))
            Return Task.FromResult(New ObjectResult(Of IlmClient.AssetsResultDto)(Nothing, ServiceNotReachableText))
        End Function

        Public Function RequestIlmTrackSearchAsync(query As String, params As IlmClient.SearchCommercialParameters, cancellation As Threading.CancellationToken) As Task(Of ObjectResult(Of List(Of IlmClient.AssetsResultDto)))
            Return Task.FromResult(New ObjectResult(Of List(Of IlmClient.AssetsResultDto))(Nothing, ServiceNotReachableText))
        End Function

#End Region

    End Class

    Partial Public Class MyriadDatabase

        Private Shared ReadOnly _CustomFieldTypes As New ConcurrentDictionary(Of String, List(Of MediaCustomFieldType))

        Public Function IsMediaIdValid(mediaId As Integer) As Boolean
            Return Media.IsMediaIdValid(mediaId)
        End Function

        ''' <summary>The item (Nothing when there is none).</summary>
        Public Function GetMediaItem(mediaId As Integer) As MediaItem
            Return Media.ReadItem(mediaId, True)
        End Function

        Public Function ReadMediaCustomFieldTypesAsync() As Task(Of List(Of MediaCustomFieldType))
            Dim fields As List(Of MediaCustomFieldType) = Nothing
            Return Task.FromResult(If(_CustomFieldTypes.TryGetValue(DatabaseName, fields), fields.ToList, New List(Of MediaCustomFieldType)))
        End Function

        Public Function WriteMediaCustomFieldTypesAsync(fields As List(Of MediaCustomFieldType)) As Task(Of BooleanResult)
            _CustomFieldTypes(DatabaseName) = If(fields, New List(Of MediaCustomFieldType)).ToList
            Return Task.FromResult(New BooleanResult(True))
        End Function

        ''' <summary>What the mass-change view shows for the station.</summary>
        Public Function ReadMassChangeMediaDisplayInfoAsync(stationId As Integer) As Task(Of Media.MassChange.MassChangeMediaDisplayInfo)
            Return Task.FromResult(New Media.MassChange.MassChangeMediaDisplayInfo)
        End Function

        ''' <summary>The station's attribute value with the description, as written (Nothing when it has none).</summary>
        Public Function FindAttributeByDescription(description As String, stationId As Integer, itemType As MyriadItemTypes, attributeType As AttributeTypeInfo.AttributesTypeEnum, silentMode As Boolean) As StationAttribute
            Return ReadStoredStationAttributes(stationId, itemType, attributeType).FirstOrDefault(Function(a) String.Equals(a.Description, description, StringComparison.OrdinalIgnoreCase))
        End Function

    End Class

    Partial Public Class MyriadDatabaseBase

        Partial Public Class DatabaseSettingsClass
            Public Sub SetLastMediaReplicationDate(dateUtc As Date)
                LastMediaReplicationUtc = dateUtc
            End Sub
        End Class

        Partial Public Class MediaSettings
            Public Property ExternalReferencesMustBeUnique As Boolean
            Public Property IsDatabasePlayoutModeMyriadPlayout As Boolean = True
            Public Property PreviewIntroLeadOut As TimeSpan = TimeSpan.FromSeconds(2)
            Public Property PreviewExtroLeadIn As TimeSpan = TimeSpan.FromSeconds(2)
        End Class

    End Class

    Partial Public Class MediaItemAttributeCopier

        Private ReadOnly _Database As MyriadDatabase

        Public Sub New(database As MyriadDatabase)
            _Database = database
        End Sub

        ''' <summary>Copies the item's attributes of the kinds selected from the source station to each destination station, and writes the item.</summary>
        Public Function CopyMediaItemAttributesAsync(item As MediaItem, selectedAttributes As List(Of AttributeTypeInfo.AttributesTypeEnum), sourceStationId As Integer, destStationIds As List(Of Integer)) As Task(Of CopyResult)
            Return CopyItemAttributesAsync(New List(Of MediaItem) From {item}, selectedAttributes, sourceStationId, destStationIds, True)
        End Function

        Public Function CopyItemAttributesAsync(items As List(Of MediaItem), selectedAttributes As List(Of AttributeTypeInfo.AttributesTypeEnum), sourceStationId As Integer, destStationIds As List(Of Integer), silentMode As Boolean) As Task(Of CopyResult)
            Dim result As New CopyResult
            For Each item In items.Where(Function(i) i IsNot Nothing)
                Dim changed = False
                For Each attributeType In If(selectedAttributes, New List(Of AttributeTypeInfo.AttributesTypeEnum))
                    Dim source = item.ItemAttributes.Where(Function(a) a.StationId = sourceStationId AndAlso a.AttributeType = attributeType).ToList
                    If Not source.Any Then
                        result.Warnings.Add($"Media item {item.MediaId} has no {attributeType} attribute at station {sourceStationId}")
                        Continue For
                    End If
                    For Each dest In destStationIds.Where(Function(d) d <> sourceStationId)
                        item.ItemAttributes.RemoveAll(Function(a) a.StationId = dest AndAlso a.AttributeType = attributeType)
                        For Each copy In source.Select(Function(a) CloneObject.CloneEx(a))
                            copy.StationId = dest
                            item.ItemAttributes.Add(copy)
                        Next
                        changed = True
                    Next
                Next
                If changed Then
                    _Database?.Media.WriteItem(item, MediaItemAdditionalInfoEnum.None, MyriadMedia.WriteMediaItemFlags.None)
                    result.ChangedItems.Add(item.MediaId)
                End If
            Next
            Return Task.FromResult(result)
        End Function

    End Class

    Partial Public Class MyriadLog
        ''' <summary>The station's AI voice-link templates: none are stored here.</summary>
        Public Function GetAiVoiceLinkTemplatesAsync() As Task(Of List(Of AiVoiceLinkTemplateInformation))
            Return Task.FromResult(New List(Of AiVoiceLinkTemplateInformation))
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Media

    Partial Public Class IMedia
        ''' <summary>A search's items, and its failure when it failed.</summary>
        Partial Public Class SearchMediaResults
            Inherits ResultBase

            Public Sub New()
                Success = True
            End Sub

            ''' <summary>The most items the search returned (0: no limit).</summary>
            Public Property NumberOfResultsLimitedTo As Integer
        End Class
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public MustInherit Class AiVoiceLinkGeneratorBase
        ''' <summary>The provider's voice models: no voice service is reachable here, so the read fails saying so.</summary>
        Public Overridable Function GetAvailableVoiceModelsAsync(refresh As Boolean, databaseName As String, stationId As Integer) As Task(Of ObjectResult(Of List(Of VoiceModel)))
            Return Task.FromResult(New ObjectResult(Of List(Of VoiceModel))(Nothing, "No voice service can be reached."))
        End Function
    End Class

End Namespace


Namespace GaldeLio.MyriadDatabaseCore6.AiVoiceLinks

    ''' <summary>The outside AI voice-link service's client: it cannot be reached here, so its reads fail saying so.</summary>
    Public Class FuturiAudioAiGenerator
        Public Sub New(database As MyriadDatabase, stationId As Integer)
        End Sub

        Public Function DownloadAvailableBreaknotesAsync(cancellation As Object) As Task(Of ObjectResult(Of Dictionary(Of String, String)))
            Return Task.FromResult(New ObjectResult(Of Dictionary(Of String, String))(Nothing, "The AI voice-link service cannot be reached from here."))
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>Converts media files (previews, transfers). No audio converter is here: each conversion fails saying so.</summary>
    Public Class ImportConverter

        Public Class ConversionEventArgs
            Inherits EventArgs
            Public Property ConversionProgress As MyriadCore6.ConversionProgress
        End Class

        Public Class OverallEventArgs
            Inherits EventArgs
            Public Property Converted As Integer
        End Class

        Public Event ConversionError(sender As Object, e As ConversionEventArgs)
        Public Event ConversionComplete(sender As Object, e As ConversionEventArgs)
        Public Event Overall(sender As Object, e As OverallEventArgs)

        Public Sub ConvertMedia(mediaId As Integer, filePart As Object, format As Object, bufferSize As Integer)
            RaiseEvent ConversionError(Me, New ConversionEventArgs With {.ConversionProgress = New MyriadCore6.ConversionProgress With {.MediaId = mediaId, .ErrorMessage = "No audio converter is available here."}})
        End Sub

    End Class

    Partial Public Class MyriadDatabase
        Public ReadOnly Property ImportConverter As New ImportConverter
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>A media task the remote edit server starts: it keeps what it was prepared with; its work runs when started.</summary>
    Public MustInherit Class MediaMyriadTaskBase
        Inherits MyriadTasks.MyriadTaskBase

        Public Property Params As Object
        ''' <summary>The database the task works on, by name (its media store is the one its clients share); the task storage that makes the task sets it.</summary>
        Public Property DatabaseName As String = ""

        Public Overridable Function PrepareTaskAsync(parameters As Object, manager As MyriadTasks.MyriadTaskManager) As Task(Of BooleanResult)
            Me.Params = parameters
            Return Task.FromResult(New BooleanResult(True))
        End Function

        ''' <summary>Starts the task's work in the background (its end is recorded on the task); True once started.</summary>
        Public Function StartTask() As BooleanResult
            Status = TaskStatusEnum.Running
            Task.Run(Async Function()
                         Dim result As BooleanResult
                         Try
                             result = Await RunAsync()
                         Catch ex As Exception
                             result = New BooleanResult(ex)
                         End Try
                         TaskResult = result
                         Status = If(result IsNot Nothing AndAlso result.Result, TaskStatusEnum.Completed, TaskStatusEnum.Failed)
                     End Function)
            Return New BooleanResult(True)
        End Function

        Protected MustOverride Function RunAsync() As Task(Of BooleanResult)

        ''' <summary>Opens the task's database by its name.</summary>
        Protected Async Function OpenTaskDatabaseAsync() As Task(Of MyriadDatabase)
            Dim database As New MyriadDatabase
            Await database.OpenDatabaseAsync(DatabaseName, "", New OpenDatabaseParams(True, False))
            Return database
        End Function
    End Class

    ''' <summary>Installs a media pack from a web address: the maker's pack format is not read here, so the task fails saying so.</summary>
    Public Class InstallMediaPackMyriadTask
        Inherits MediaMyriadTaskBase

        Public Class InstallMediaPackTaskParams
            Public Property DownloadMediaPack As Boolean
            Public Property MediaPackLocation As String = ""
        End Class

        Protected Overrides Function RunAsync() As Task(Of BooleanResult)
            Return Task.FromResult(New BooleanResult(False, "Media packs cannot be read here."))
        End Function
    End Class

End Namespace


Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>Imports a file (from the staging folder) into a media item: the file is recorded as the item's audio, not converted (transport files go to the transport-file import). Pool tracks ("POOL:id") come from a service that cannot be reached here.</summary>
    Partial Public Class ImportMediaMyriadTask
        Inherits MediaMyriadTaskBase

        Public Class ImportMediaTaskParams
            Public Property Filename As String = ""
            Public Property MediaId As Integer
            Public Property ImportParams As MyriadMedia.ImportMediaFileParams
            Public Property DeleteSourceFileOnSuccess As Boolean
            ''' <summary>Whether the file replaces an existing item's audio (the item must exist).</summary>
            Public Property ReplaceMode As Boolean
        End Class

        Protected Overrides Async Function RunAsync() As Task(Of BooleanResult)
            Dim p = TryCast(Params, ImportMediaTaskParams)
            If p Is Nothing Then Return New BooleanResult(False, "No import parameters")
            If p.Filename.StartsWith("POOL:", StringComparison.OrdinalIgnoreCase) Then Return New BooleanResult(False, "The pool service cannot be reached from here.")
            Dim database = Await OpenTaskDatabaseAsync()
            If p.ReplaceMode Then
                Dim existing = database.Media.ReadItem(p.MediaId, True)
                If existing Is Nothing Then Return New BooleanResult(False, $"Media item {p.MediaId} not found")
                Dim replaced = Await database.Media.ReplaceMediaItemAudioAsync(existing, p.Filename, p.ImportParams, True, True, True)
                If replaced.Result AndAlso p.DeleteSourceFileOnSuccess Then IO.File.Delete(p.Filename)
                Return replaced
            End If
            Dim result = If(TypeOf p.ImportParams Is MyriadMedia.ImportTransportFileParams, Await database.Media.ImportTransportFileAsync(p.MediaId, p.Filename, p.ImportParams, True), Await database.Media.ImportMediaFileAsync(p.MediaId, p.Filename, p.ImportParams, True))
            If result.Success AndAlso p.DeleteSourceFileOnSuccess Then IO.File.Delete(p.Filename)
            If result.Success AndAlso p.DeleteSourceFolderOnSuccess AndAlso IO.Directory.Exists(IO.Path.GetDirectoryName(p.Filename)) Then IO.Directory.Delete(IO.Path.GetDirectoryName(p.Filename), True)
            Return New BooleanResult(result.Success, result.FailureReason)
        End Function
    End Class

End Namespace
