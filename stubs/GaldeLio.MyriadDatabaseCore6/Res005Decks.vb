' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' media decks (a category's items at a station) part 005's hub reads and changes. An item is in a deck
' when its first category attribute at the station is the deck's; each deck item's place and play count
' are kept in memory beside the media store's items. A deck reads in place order (items without a place
' last, by media id); a shuffle gives the items a new random order of places 1..n, a squash renumbers the
' places 1..n in their order, written changes keep the places and play counts given, and a cleared play
' count reads 0. A change for an item that is not in the deck is refused.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6.Media
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6.Media

    ''' <summary>A deck item's station, place and play count, as a deck is read and its changes are written.</summary>
    Partial Public Class MediaDeckItem
        Public Property StationId As Integer
        Public Property Position As Integer
        Public Property PlayCount As Integer
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MediaDeckItemExtended
        Inherits MediaDeckItem
    End Class

    Partial Public Class MyriadMedia

        Private ReadOnly _DeckPlaces As New Dictionary(Of (StationId As Integer, CategoryNumber As Integer, MediaId As Integer), (Position As Integer, PlayCount As Integer))

        ''' <summary>The items of the type whose first category at the station is the one given.</summary>
        Friend Function DeckItems(stationId As Integer, itemType As MediaItemTypes, categoryNumber As Integer) As List(Of MediaItem)
            Return _Items.Values.Where(Function(i) (itemType = MediaItemTypes.All OrElse CInt(i.ItemType) = CInt(itemType)) AndAlso
                                           i.GetAttributeNumbers(stationId, AttributeTypeInfo.AttributesTypeEnum.Category).FirstOrDefault = categoryNumber AndAlso
                                           i.GetAttributeNumbers(stationId, AttributeTypeInfo.AttributesTypeEnum.Category).Any).ToList
        End Function

        ''' <summary>The deck's items with their places and play counts, in place order (items without a place last, by media id).</summary>
        Friend Function ReadDeck(stationId As Integer, itemType As MediaItemTypes, categoryNumber As Integer) As List(Of MediaDeckItemExtended)
            SyncLock _DeckPlaces
                Return DeckItems(stationId, itemType, categoryNumber).Select(Function(i)
                                                                                 Dim kept As (Position As Integer, PlayCount As Integer) = Nothing
                                                                                 _DeckPlaces.TryGetValue((stationId, categoryNumber, i.MediaId), kept)
                                                                                 Return New MediaDeckItemExtended(i) With {.MediaId = i.MediaId, .StationId = stationId, .CategoryNumber = categoryNumber, .Position = kept.Position, .PlayCount = kept.PlayCount}
                                                                             End Function).OrderBy(Function(d) If(d.Position > 0, d.Position, Integer.MaxValue)).ThenBy(Function(d) d.MediaId).ToList
            End SyncLock
        End Function

        ''' <summary>Keeps the items' places and play counts; False, and nothing kept, when one is not in its deck.</summary>
        Friend Function WriteDeckPlaces(items As IEnumerable(Of MediaDeckItem)) As Boolean
            If items Is Nothing OrElse items.Any(Function(d) Not DeckItems(d.StationId, MediaItemTypes.All, d.CategoryNumber).Any(Function(i) i.MediaId = d.MediaId)) Then Return False
            SyncLock _DeckPlaces
                For Each d In items
                    _DeckPlaces((d.StationId, d.CategoryNumber, d.MediaId)) = (d.Position, d.PlayCount)
                Next
            End SyncLock
            Return True
        End Function

        ''' <summary>Sets the deck item's play count to 0; refused when the item is not in the deck.</summary>
        Public Function ClearDeckItemPlayCountAsync(stationId As Integer, mediaId As Integer, categoryNumber As Integer) As Task(Of BooleanResult)
            Dim item = ReadDeck(stationId, MediaItemTypes.All, categoryNumber).FirstOrDefault(Function(d) d.MediaId = mediaId)
            If item Is Nothing Then Return Task.FromResult(New BooleanResult(False, $"Media item {mediaId} is not in category {categoryNumber}'s deck"))
            item.PlayCount = 0
            Return Task.FromResult(New BooleanResult(WriteDeckPlaces({item})))
        End Function

    End Class

    Partial Public Class ScheduleStorage

        ''' <summary>The items in the deck (the category at the station), in the order asked.</summary>
        Public Function ReadDeckItemsAsync(stationId As Integer, itemType As MediaItemTypes, categoryNumber As Integer, order As ReadDeckItemsOrderEnum) As Task(Of ObjectResult(Of List(Of MediaDeckItemExtended)))
            If Database Is Nothing Then Return Task.FromResult(New ObjectResult(Of List(Of MediaDeckItemExtended))(Nothing, "No database is open"))
            Dim items = Database.Media.ReadDeck(stationId, itemType, categoryNumber)
            If order = ReadDeckItemsOrderEnum.ItemTitle Then items = items.OrderBy(Function(i) i.Item.ItemTitle, StringComparer.OrdinalIgnoreCase).ToList
            If order = ReadDeckItemsOrderEnum.MediaId Then items = items.OrderBy(Function(i) i.MediaId).ToList
            Return Task.FromResult(New ObjectResult(Of List(Of MediaDeckItemExtended))(items))
        End Function

        ''' <summary>The decks here are the items' own category attributes, so there is no separate deck list to fall out of step: True once a database is open.</summary>
        Public Function CheckDeckIntegrityAsync(stationId As Integer, itemType As MediaItemTypes, silentMode As Boolean) As Task(Of Boolean)
            Return Task.FromResult(Database IsNot Nothing)
        End Function

        ''' <summary>Gives the deck's items a new random order (places 1..n); answers each item's media id and new place, in that order.</summary>
        Public Function ShuffleDeckItemsAsync(stationId As Integer, itemType As MediaItemTypes, categoryNumber As Integer, silentMode As Boolean) As Task(Of List(Of Tuple(Of Integer, Integer)))
            Dim deck = Database.Media.ReadDeck(stationId, itemType, categoryNumber)
            Dim shuffled = deck.OrderBy(Function(d) Guid.NewGuid).ToList
            If deck.Count > 1 AndAlso shuffled.SequenceEqual(deck) Then shuffled = deck.Skip(1).Concat(deck.Take(1)).ToList
            For index = 0 To shuffled.Count - 1
                shuffled(index).Position = index + 1
            Next
            Database.Media.WriteDeckPlaces(shuffled)
            Return Task.FromResult(shuffled.Select(Function(d) Tuple.Create(d.MediaId, d.Position)).ToList)
        End Function

        ''' <summary>Numbers the deck's places 1..n in their order.</summary>
        Public Function SquashDeckAsync(stationId As Integer, itemType As MediaItemTypes, categoryNumber As Integer, silentMode As Boolean) As Task(Of Boolean)
            Dim deck = Database.Media.ReadDeck(stationId, itemType, categoryNumber)
            For index = 0 To deck.Count - 1
                deck(index).Position = index + 1
            Next
            Return Task.FromResult(Database.Media.WriteDeckPlaces(deck))
        End Function

        ''' <summary>Keeps the items' places and play counts; False, and nothing kept, when an item is not in its deck.</summary>
        Public Function WriteDeckItemSchedulingChangesAsync(items As List(Of MediaDeckItem), silentMode As Boolean) As Task(Of Boolean)
            Return Task.FromResult(Database.Media.WriteDeckPlaces(items))
        End Function

    End Class

End Namespace
