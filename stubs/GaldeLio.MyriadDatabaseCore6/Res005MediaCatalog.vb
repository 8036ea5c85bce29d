' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the media
' catalog members part 005's hub pieces (ConnectionSr-Media .ArtistGroupCollections,
' .ReadMediaPackets, .MediaPacketItems, .AdvertLines, .AdvertBreaksAndFutureMoves, .FutureMoveEdits,
' .FutureMovesReportAndExternalReferences, .MediaPackAndPersonalJumps, .MediaJumpsAndUsedByReport,
' .ChangeNotificationAndStatistics, .CountsDurationAndCueFile, .ImportReportAndDecks) call -- artist group
' members, media packets and their items, future moves, advert lines, decks and item counts by attribute
' (read from the items' station attributes), jump sets (XML files), and the future-moves, media-used-by
' and statistics reports. No SQL Server runs here: what callers write is kept in memory (beside the
' items of the media store) and read back; what nothing wrote reads as empty. Advertisers come from a
' traffic system and the shared artist-group collections from the maker's public data service; neither
' is reachable, so no advertiser is listed and the collections fail saying so.
Imports System.Xml.Serialization
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6.Adverts
Imports GaldeLio.MyriadDatabaseCore6.FutureMoves
Imports GaldeLio.MyriadDatabaseCore6.Packets
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPublicData.Core.Artists

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class ArtistGroupInfo
        ''' <summary>The artists in the group.</summary>
        Public Property ArtistIds As New List(Of Integer)
    End Class

    Partial Public Class MyriadMedia

        Private ReadOnly _PacketItems As New List(Of MediaPacketItem)

        ''' <summary>Removes the artist from the group's members.</summary>
        Public Function RemoveArtistFromArtistGroupAsync(artistGroupId As Integer, artistId As Integer, flags As WriteArtistGroupFlags) As Task(Of BooleanResult)
            SyncLock _ArtistGroups
                Dim group = _ArtistGroups.FirstOrDefault(Function(g) g.ArtistGroupId = artistGroupId)
                If group Is Nothing Then Return Task.FromResult(New BooleanResult(False, $"Artist group {artistGroupId} not found"))
                Return Task.FromResult(New BooleanResult(group.ArtistIds.Remove(artistId)))
            End SyncLock
        End Function

#Region "Packets"

        Private Function FindPacket(packetReference As Integer) As MediaPacketInfo
            SyncLock _Packets
                Return _Packets.FirstOrDefault(Function(p) p.Reference = packetReference)
            End SyncLock
        End Function

        ''' <summary>Makes the packet's MediaIds those of its items (in order of adding).</summary>
        Private Sub KeepPacketMediaIds(packetReference As Integer)
            Dim info = FindPacket(packetReference)
            If info Is Nothing Then Return
            SyncLock _PacketItems
                info.MediaIds = _PacketItems.Where(Function(i) i.PacketReference = packetReference).Select(Function(i) i.MediaId).ToList
            End SyncLock
        End Sub

        ''' <summary>The packet with copies of its items (kept in order of adding).</summary>
        Private Function PacketWithItems(info As MediaPacketInfo, readItems As Boolean) As MediaPacket
            SyncLock _PacketItems
                Dim items = _PacketItems.Where(Function(i) i.PacketReference = info.Reference).ToList
                Return New MediaPacket With {.Info = CloneObject.CloneEx(info), .Items = If(readItems, items.Select(Function(i) CloneObject.CloneEx(i)).ToList, New List(Of MediaPacketItem))}
            End SyncLock
        End Function

        Public Function ReadMediaPacketInfoAsync(packetReference As Integer) As Task(Of ObjectResult(Of MediaPacketInfo))
            Dim info = FindPacket(packetReference)
            If info Is Nothing Then Return Task.FromResult(New ObjectResult(Of MediaPacketInfo)(Nothing, $"No media packet has reference {packetReference}"))
            Return Task.FromResult(New ObjectResult(Of MediaPacketInfo)(PacketWithItems(info, False).Info))
        End Function

        Public Function ReadMediaPacketAsync(packetReference As Integer) As Task(Of ObjectResult(Of MediaPacket))
            Dim info = FindPacket(packetReference)
            If info Is Nothing Then Return Task.FromResult(New ObjectResult(Of MediaPacket)(Nothing, $"No media packet has reference {packetReference}"))
            Return Task.FromResult(New ObjectResult(Of MediaPacket)(PacketWithItems(info, True)))
        End Function

        ''' <summary>The station's packets, of the item type and category when given.</summary>
        Public Function ReadAllMediaPacketsAsync(stationId As Integer, itemType As MediaItemTypes?, categoryNumber As Integer?, readPacketItems As Boolean) As Task(Of ObjectResult(Of List(Of MediaPacket)))
            Dim infos As List(Of MediaPacketInfo)
            SyncLock _Packets
                infos = _Packets.Where(Function(p) p.StationId = stationId AndAlso
                                           (Not itemType.HasValue OrElse itemType.Value = MediaItemTypes.All OrElse p.ItemType = itemType.Value) AndAlso
                                           (Not categoryNumber.HasValue OrElse p.CategoryNumber = categoryNumber.Value)).ToList
            End SyncLock
            Return Task.FromResult(New ObjectResult(Of List(Of MediaPacket))(infos.Select(Function(p) PacketWithItems(p, readPacketItems)).ToList))
        End Function

        ''' <summary>The station's packets that hold the item, each with the item's place in it.</summary>
        Public Function ReadMediaPacketsForItemAsync(stationId As Integer, mediaId As Integer) As Task(Of ObjectResult(Of List(Of ReadMediaPacketsForItemResult)))
            Dim found As New List(Of ReadMediaPacketsForItemResult)
            SyncLock _PacketItems
                For Each item In _PacketItems.Where(Function(i) i.MediaId = mediaId)
                    Dim info = FindPacket(item.PacketReference)
                    If info IsNot Nothing AndAlso info.StationId = stationId Then found.Add(New ReadMediaPacketsForItemResult With {.Packet = CloneObject.CloneEx(info), .Item = CloneObject.CloneEx(item)})
                Next
            End SyncLock
            Return Task.FromResult(New ObjectResult(Of List(Of ReadMediaPacketsForItemResult))(found))
        End Function

        ''' <summary>Adds the item to its packet (which must be kept, at the station); answers the item's reference.</summary>
        Public Function AddItemToMediaPacketAsync(stationId As Integer, item As MediaPacketItem) As Task(Of IntegerResult)
            If item Is Nothing Then Return Task.FromResult(New IntegerResult(0, "No packet item was supplied."))
            Dim info = FindPacket(item.PacketReference)
            If info Is Nothing OrElse info.StationId <> stationId Then Return Task.FromResult(New IntegerResult(0, $"No media packet {item.PacketReference} at station {stationId}"))
            SyncLock _PacketItems
                If _PacketItems.Any(Function(i) i.PacketReference = item.PacketReference AndAlso i.MediaId = item.MediaId) Then Return Task.FromResult(New IntegerResult(0, $"Media item {item.MediaId} is already in the packet"))
                item.Reference = If(_PacketItems.Any, _PacketItems.Max(Function(i) i.Reference), 0) + 1
                _PacketItems.Add(CloneObject.CloneEx(item))
            End SyncLock
            KeepPacketMediaIds(item.PacketReference)
            Return Task.FromResult(New IntegerResult(item.Reference))
        End Function

        Public Function RemoveItemFromMediaPacketAsync(packet As MediaPacketInfo, mediaId As Integer) As Task(Of BooleanResult)
            If packet Is Nothing Then Return Task.FromResult(New BooleanResult(False, "No media packet was supplied."))
            Dim removed As Boolean
            SyncLock _PacketItems
                removed = _PacketItems.RemoveAll(Function(i) i.PacketReference = packet.Reference AndAlso i.MediaId = mediaId) > 0
            End SyncLock
            KeepPacketMediaIds(packet.Reference)
            Return Task.FromResult(New BooleanResult(removed))
        End Function

        Public Function UpdateMediaPacketItemPlayTargetAndCountAsync(item As MediaPacketItem) As Task(Of BooleanResult)
            If item Is Nothing Then Return Task.FromResult(New BooleanResult(False, "No packet item was supplied."))
            SyncLock _PacketItems
                Dim kept = _PacketItems.FirstOrDefault(Function(i) i.PacketReference = item.PacketReference AndAlso i.MediaId = item.MediaId)
                If kept Is Nothing Then Return Task.FromResult(New BooleanResult(False, $"Media item {item.MediaId} is not in packet {item.PacketReference}"))
                kept.PlayTarget = item.PlayTarget
                kept.PlayCount = item.PlayCount
            End SyncLock
            Return Task.FromResult(New BooleanResult(True))
        End Function

#End Region

#Region "Future moves"

        Private Function FutureMoves(match As Func(Of MediaItemFutureMove, Boolean)) As ObjectResult(Of List(Of MediaItemFutureMove))
            SyncLock _FutureMoves
                Return New ObjectResult(Of List(Of MediaItemFutureMove))(_FutureMoves.Where(match).OrderBy(Function(m) m.MoveDateUtc).Select(Function(m) CloneObject.CloneEx(m)).ToList)
            End SyncLock
        End Function

        ''' <summary>The item's moves (at the attributes station, when given).</summary>
        Public Function ReadMediaItemFutureMovesAsync(mediaId As Integer, attributesStationId As Integer?) As Task(Of ObjectResult(Of List(Of MediaItemFutureMove)))
            Return Task.FromResult(FutureMoves(Function(m) m.MediaId = mediaId AndAlso (Not attributesStationId.HasValue OrElse m.AttributesStationId = attributesStationId.Value)))
        End Function

        ''' <summary>The station's moves due on or before the time.</summary>
        Public Function ReadStationMediaItemFutureMovesAsync(attributeStationId As Integer, itemsOnOrBeforeDateUtc As Date) As Task(Of ObjectResult(Of List(Of MediaItemFutureMove)))
            Return Task.FromResult(FutureMoves(Function(m) m.AttributesStationId = attributeStationId AndAlso m.MoveDateUtc <= itemsOnOrBeforeDateUtc))
        End Function

        ''' <summary>The station's moves not yet made.</summary>
        Public Function ReadPendingStationMediaItemFutureMovesAsync(attributeStationId As Integer) As Task(Of ObjectResult(Of List(Of MediaItemFutureMove)))
            Return Task.FromResult(FutureMoves(Function(m) m.AttributesStationId = attributeStationId AndAlso m.Status = FutureMoveStatusEnum.Pending))
        End Function

        ''' <summary>Keeps the move under a new reference and answers it.</summary>
        Public Async Function WriteNewMediaItemFutureMoveAsync(futureMove As MediaItemFutureMove, silentMode As Boolean) As Task(Of IntegerResult)
            If futureMove Is Nothing Then Return New IntegerResult(0, "No future move was supplied.")
            futureMove.Reference = 0
            Dim written = Await WriteMediaItemFutureMoveAsync(futureMove, silentMode)
            Return If(written.Success, New IntegerResult(futureMove.Reference), New IntegerResult(0, written.FailOrExceptionMessage))
        End Function

        Public Function DeleteMediaItemFutureMoveAsync(reference As Integer, mediaId As Integer, silentMode As Boolean) As Task(Of BooleanResult)
            SyncLock _FutureMoves
                If _FutureMoves.RemoveAll(Function(m) m.Reference = reference AndAlso m.MediaId = mediaId) = 0 Then Return Task.FromResult(New BooleanResult(False, $"No future move has reference {reference}"))
            End SyncLock
            Return Task.FromResult(New BooleanResult(True))
        End Function

        Public Function UpdateMediaItemFutureMoveStatus(reference As Integer, status As FutureMoveStatusEnum) As BooleanResult
            SyncLock _FutureMoves
                Dim kept = _FutureMoves.FirstOrDefault(Function(m) m.Reference = reference)
                If kept Is Nothing Then Return New BooleanResult(False, $"No future move has reference {reference}")
                kept.Status = status
            End SyncLock
            Return New BooleanResult(True)
        End Function

        ''' <summary>The packets that hold the item and its moves, as lines of the media-used-by report.</summary>
        Friend Function UsedByLines(mediaId As Integer) As List(Of Reports.ReportItem)
            Dim lines As New List(Of Reports.ReportItem)
            SyncLock _PacketItems
                For Each item In _PacketItems.Where(Function(i) i.MediaId = mediaId)
                    lines.Add(New Reports.ReportItem With {.Caption = "Media packet", .Value = If(FindPacket(item.PacketReference)?.PacketName, CStr(item.PacketReference))})
                Next
            End SyncLock
            For Each move In FutureMoves(Function(m) m.MediaId = mediaId).Result
                lines.Add(New Reports.ReportItem With {.Caption = "Future move", .Value = $"{move.MoveDateUtc:u} {move.Status}"})
            Next
            Return lines
        End Function

#End Region

#Region "Decks and item counts"

        ''' <summary>How many items carry each attribute value at the station (of the types given; all types when none is).</summary>
        Friend Function ItemCountsByAttribute(stationId As Integer, attributeTypes As ICollection(Of AttributeTypeInfo.AttributesTypeEnum)) As List(Of ItemCountByAttributeStructure)
            Return _Items.Values.SelectMany(Function(i) i.ItemAttributes.Where(Function(a) a.StationId = stationId AndAlso (attributeTypes Is Nothing OrElse attributeTypes.Count = 0 OrElse attributeTypes.Contains(a.AttributeType))).
                                           Select(Function(a) (Type:=CInt(a.AttributeType), Number:=a.AttributeNumber)).Distinct).
                GroupBy(Function(k) k).OrderBy(Function(g) g.Key.Type).ThenBy(Function(g) g.Key.Number).
                Select(Function(g) New ItemCountByAttributeStructure With {.AttributeType = CType(g.Key.Type, AttributeTypeInfo.AttributesTypeEnum), .AttributeNumber = g.Key.Number, .ItemCount = g.Count}).ToList
        End Function

#End Region

    End Class

    Partial Public Class ScheduleStorage

        ''' <summary>The database whose media store holds the decks' items.</summary>
        Friend Property Database As MyriadDatabase

        Public Function ReadStationsItemAllAttributesCountsAsync(stationId As Integer) As Task(Of ObjectResult(Of List(Of ItemCountByAttributeStructure)))
            Return ReadStationsItemCountsByAttributeAsync(stationId, Nothing)
        End Function

        Public Function ReadStationsItemCountsByAttributeAsync(stationId As Integer, params As ReadStationsItemCountsByAttributesParams) As Task(Of ObjectResult(Of List(Of ItemCountByAttributeStructure)))
            If Database Is Nothing Then Return Task.FromResult(New ObjectResult(Of List(Of ItemCountByAttributeStructure))(Nothing, "No database is open"))
            Return Task.FromResult(New ObjectResult(Of List(Of ItemCountByAttributeStructure))(Database.Media.ItemCountsByAttribute(stationId, params?.AttributeTypes)))
        End Function

    End Class

    Partial Public Class SearchMediaParams
        Public Property UseItemType As Boolean
        Public Property UseCategory As Boolean
        Public Property Category As Integer

        ''' <summary>The item type (when UseItemType) and first category at the attributes station (when UseCategory; 0 for none) the item must have.</summary>
        Private Function MatchesTypeAndCategory(item As MediaItem) As Boolean
            If UseItemType AndAlso ItemType <> MediaItemTypes.All AndAlso CInt(item.ItemType) <> CInt(ItemType) Then Return False
            Return Not UseCategory OrElse item.GetAttributeNumbers(AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.Category).FirstOrDefault = Category
        End Function
    End Class

    Partial Public Class AdvertsStorage

        Private ReadOnly _Lines As New List(Of AdvertLine)

        ''' <summary>Replaces the item's advert lines with those given.</summary>
        Public Function WriteAdvertLinesAsync(mediaItem As MediaItem, lines As List(Of AdvertLine), silentMode As Boolean) As Task(Of Boolean)
            If mediaItem Is Nothing Then Return Task.FromResult(False)
            SyncLock _Lines
                _Lines.RemoveAll(Function(l) l.MediaId = mediaItem.MediaId)
                For Each line In If(lines, New List(Of AdvertLine))
                    Dim kept = CloneObject.CloneEx(line)
                    kept.MediaId = mediaItem.MediaId
                    kept.Reference = If(_Lines.Any, _Lines.Max(Function(l) l.Reference), 0) + 1
                    _Lines.Add(kept)
                Next
            End SyncLock
            Return Task.FromResult(True)
        End Function

        ''' <summary>The item's lines (those for every station and, when given, the station's).</summary>
        Public Function ReadAllAdvertLinesAsync(mediaId As Integer, stationId As Integer?, silentMode As Boolean) As Task(Of List(Of AdvertLine))
            SyncLock _Lines
                Return Task.FromResult(_Lines.Where(Function(l) l.MediaId = mediaId AndAlso (Not stationId.HasValue OrElse Not l.StationId.HasValue OrElse l.StationId.Value = stationId.Value)).
                                       Select(Function(l) CloneObject.CloneEx(l)).ToList)
            End SyncLock
        End Function

        ''' <summary>One entry per advert (an item with lines for every station or for this one).</summary>
        Public Function ReadAdvertsDisplayAsync(stationId As Integer, params As ReadAdvertsParams, progress As Object, silentMode As Boolean) As Task(Of List(Of AdvertViewModel))
            SyncLock _Lines
                Return Task.FromResult(_Lines.Where(Function(l) Not l.StationId.HasValue OrElse l.StationId.Value = stationId).Select(Function(l) l.MediaId).Distinct.OrderBy(Function(id) id).
                                       Select(Function(id) New AdvertViewModel With {.MediaId = id}).ToList)
            End SyncLock
        End Function

        ''' <summary>Advertisers come from a traffic system, which is not here: none are listed.</summary>
        Public Function ReadAllAdvertisersAsync() As Task(Of ObjectResult(Of List(Of Advertiser)))
            Return Task.FromResult(New ObjectResult(Of List(Of Advertiser))(New List(Of Advertiser)))
        End Function

    End Class

    Partial Public Class MyriadLog
        ''' <summary>The log's adverts (items whose media item is an advert), in log order.</summary>
        Friend Function AdvertItems() As List(Of LogItem)
            Return ItemsInOrder().Where(Function(i) i.MediaItem IsNot Nothing AndAlso i.MediaItem.ItemType = MyriadItemTypes.Advert).ToList
        End Function
    End Class

    Partial Public Class MyriadPublicData
        Private Const PublicDataNotReachableText As String = "The public data service cannot be reached from here."

        Public Function ReadAvailableArtistGroupCollectionsAsync() As Task(Of ObjectResult(Of List(Of MPDArtistGroupCollectionInfo)))
            Return Task.FromResult(New ObjectResult(Of List(Of MPDArtistGroupCollectionInfo))(Nothing, PublicDataNotReachableText))
        End Function

        Public Function ReadArtistGroupCollectionAsync(collectionId As Integer) As Task(Of ObjectResult(Of MPDArtistGroupCollection))
            Return Task.FromResult(New ObjectResult(Of MPDArtistGroupCollection)(Nothing, PublicDataNotReachableText))
        End Function

        Public Function UploadArtistGroupsAsync(forceUpload As Boolean) As Task(Of BooleanResult)
            Return Task.FromResult(New BooleanResult(False, PublicDataNotReachableText))
        End Function
    End Class

    Partial Public Class DbCoreShared
        ''' <summary>Whose jump set it is: the user's own, the station's shared one, or the media wall's.</summary>
        Public Enum MediaItemJumpSetTypeEnum
            Personal = 0
            [Shared] = 1
            MediaWall = 2
        End Enum
    End Class

    Partial Public Class UserPreferences
        Partial Public Class MediaItemsPreferences
            ''' <summary>The user's media folder (the personal jump sets are kept under it).</summary>
            Public Property BaseDirectory As String = ""
        End Class
    End Class

    Partial Public Class SharedSettings
        Partial Public Class FileLocationsClass
            ''' <summary>The database's media folder, under the data folder.</summary>
            Public ReadOnly Property Media As String
                Get
                    Return IO.Path.Combine(If(Data, ""), "Media")
                End Get
            End Property
        End Class
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Packets

    Partial Public Class MediaPacketInfo
        ''' <summary>The item type and category the packet is for (All and 0 when it is for any).</summary>
        Public Property ItemType As MediaItemTypes = MediaItemTypes.All
        Public Property CategoryNumber As Integer
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.FutureMoves

    Partial Public Class MediaItemFutureMove
        Public Property AttributesStationId As Integer
        Public Property Status As FutureMoveStatusEnum = FutureMoveStatusEnum.Pending
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Media.Jump

    ''' <summary>A jump as a jump set holds it.</summary>
    Public Class MediaJumpItemViewModel
        Public Sub New()
        End Sub

        Public Sub New(item As MediaJumpItem)
            JumpItem = item
        End Sub

        Public Property JumpItem As MediaJumpItem
    End Class

    ''' <summary>A set of jumps to media items, kept in an XML file.</summary>
    Public Class MediaItemJumpSet
        Public Sub New(setType As DbCoreShared.MediaItemJumpSetTypeEnum)
            Me.SetType = setType
        End Sub

        Public ReadOnly Property SetType As DbCoreShared.MediaItemJumpSetTypeEnum
        Public ReadOnly Property Items As New List(Of MediaJumpItemViewModel)

        ''' <summary>Reads the set's jumps from the file; a missing file gives an empty set.</summary>
        Public Sub LoadFromFile(fileName As String)
            Items.Clear()
            If Not IO.File.Exists(fileName) Then Return
            Using reader = IO.File.OpenRead(fileName)
                Dim jumps = DirectCast(New XmlSerializer(GetType(List(Of MediaJumpItem))).Deserialize(reader), List(Of MediaJumpItem))
                Items.AddRange(jumps.Select(Function(j) New MediaJumpItemViewModel(j)))
            End Using
        End Sub

        Public Function SaveToFile(fileName As String) As BooleanResult
            Try
                Dim folder = IO.Path.GetDirectoryName(fileName)
                If folder > "" Then IO.Directory.CreateDirectory(folder)
                Using writer = IO.File.Create(fileName)
                    Call New XmlSerializer(GetType(List(Of MediaJumpItem))).Serialize(writer, Items.Where(Function(i) i.JumpItem IsNot Nothing).Select(Function(i) i.JumpItem).ToList)
                End Using
                Return New BooleanResult(True)
            Catch ex As Exception
                Return New BooleanResult(False, ex)
            End Try
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Reports

    ''' <summary>Report lines of the media library; the lines it finds are added to the list.</summary>
    Public MustInherit Class MediaReportBase
        Inherits ResLogReportBase

        Public Property Media As MyriadMedia
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Reports.Media

    ''' <summary>One line per future move of the station's items (every station's for 0).</summary>
    Partial Public Class MediaFutureMovesReport
        Inherits ResLogReportBase

        Public Property Params As New MediaFutureMovesReportParams

        Protected Overrides Function FindLines() As List(Of ReportItem)
            Dim media = MyriadDatabase?.Media
            If media Is Nothing Then Return New List(Of ReportItem)
            Dim stationId = If(Params?.StationId, 0)
            Return media.ReadAllFutureMoves().Where(Function(m) stationId = 0 OrElse m.AttributesStationId = stationId).
                Select(Function(m) New ReportItem With {.Caption = $"{m.MediaId} {media.ReadItem(m.MediaId, True)?.ItemTitle}".Trim, .Value = $"{m.MoveDateUtc:u} {m.Status}"}).ToList
        End Function
    End Class

    ''' <summary>What uses the item: the packets that hold it and its future moves.</summary>
    Public Class MediaUsedByReport
        Inherits MediaReportBase

        Public Property MediaId As Integer

        Protected Overrides Function FindLines() As List(Of ReportItem)
            Return If(Media?.UsedByLines(MediaId), New List(Of ReportItem))
        End Function
    End Class

    ''' <summary>The library's item count and total length, and the items per type.</summary>
    Public Class MediaStatisticsReport
        Inherits MediaReportBase

        Public Property AttributesStationId As Integer

        Protected Overrides Function FindLines() As List(Of ReportItem)
            If Media Is Nothing Then Return New List(Of ReportItem)
            Dim items = Media.ReadAllItems()
            Dim lines As New List(Of ReportItem) From {
                New ReportItem With {.Caption = "Media items", .Value = CStr(items.Count)},
                New ReportItem With {.Caption = "Total length", .Value = Media.ReadTotalMediaDurationAsync(False).Result.Result.ToString}}
            lines.AddRange(items.GroupBy(Function(i) i.ItemType).OrderBy(Function(g) g.Key).Select(Function(g) New ReportItem With {.Caption = g.Key.ToString, .Value = CStr(g.Count)}))
            Return lines
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadMedia
        Friend Function ReadAllFutureMoves() As List(Of MediaItemFutureMove)
            Return FutureMoves(Function(m) True).Result
        End Function

        Friend Function ReadAllItems() As List(Of MediaItem)
            Return AllItems()
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Reports.Adverts

    Partial Public Class LogAdvertInformationResult
        ''' <summary>The log's adverts.</summary>
        Public Property Adverts As New List(Of LogItem)
    End Class

    Partial Public Class AdvertReportDay
        ''' <summary>How many adverts the log holds on the day.</summary>
        Public Property AdvertsScheduled As Integer
    End Class

    ''' <summary>Advert reports read from the station's log.</summary>
    Public Module AdvertLogReports

        Public Function ReadLogAdvertInformationAsync(log As MyriadLog, params As ReadAdvertsParams, viewType As Integer, progress As Object, cancellation As Object) As Task(Of LogAdvertInformationResult)
            Return Task.FromResult(New LogAdvertInformationResult With {.Adverts = If(log?.AdvertItems(), New List(Of LogItem))})
        End Function

        ''' <summary>One line per local day of the log's adverts, with how many there are.</summary>
        Public Function ReadLogAdvertSchedulingAchievedAsync(log As MyriadLog, params As ReadAdvertsParams, progress As Object, cancellation As Object) As Task(Of List(Of AdvertReportDay))
            Dim days = If(log?.AdvertItems(), New List(Of LogItem)).
                GroupBy(Function(i) LogItemSequence.GetUtcDateTimeFromSequenceBase(i.ItemSequence.SequenceBase).ToLocalTime.Date).
                OrderBy(Function(g) g.Key).Select(Function(g) New AdvertReportDay With {.DateLocal = g.Key, .AdvertsScheduled = g.Count}).ToList
            Return Task.FromResult(days)
        End Function

    End Module

End Namespace
