' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' media decks (a category's items at a station) part 005's hub reads and changes (moved here from
' Res005MediaCatalog.vb, ResLogScheduleStorage.vb and Res005CoreStart.vb unchanged).
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6.Media
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadMedia

        ''' <summary>The items of the type whose first category at the station is the one given.</summary>
        Friend Function DeckItems(stationId As Integer, itemType As MediaItemTypes, categoryNumber As Integer) As List(Of MediaItem)
            Return _Items.Values.Where(Function(i) (itemType = MediaItemTypes.All OrElse CInt(i.ItemType) = CInt(itemType)) AndAlso
                                           i.GetAttributeNumbers(stationId, AttributeTypeInfo.AttributesTypeEnum.Category).FirstOrDefault = categoryNumber AndAlso
                                           i.GetAttributeNumbers(stationId, AttributeTypeInfo.AttributesTypeEnum.Category).Any).ToList
        End Function

        ''' <summary>No deck play counts are stored here.</summary>
        Public Function ClearDeckItemPlayCountAsync(stationId As Integer, mediaId As Integer, categoryNumber As Integer) As Task(Of BooleanResult)
            Return Task.FromResult(New BooleanResult(False, "No deck play count is stored"))
        End Function

    End Class

    Partial Public Class ScheduleStorage

        ''' <summary>The items in the deck (the category at the station), in the order asked.</summary>
        Public Function ReadDeckItemsAsync(stationId As Integer, itemType As MediaItemTypes, categoryNumber As Integer, order As ReadDeckItemsOrderEnum) As Task(Of ObjectResult(Of List(Of MediaDeckItemExtended)))
            If Database Is Nothing Then Return Task.FromResult(New ObjectResult(Of List(Of MediaDeckItemExtended))(Nothing, "No database is open"))
            Dim items = Database.Media.DeckItems(stationId, itemType, categoryNumber)
            items = If(order = ReadDeckItemsOrderEnum.ItemTitle, items.OrderBy(Function(i) i.ItemTitle, StringComparer.OrdinalIgnoreCase).ToList, items.OrderBy(Function(i) i.MediaId).ToList)
            Return Task.FromResult(New ObjectResult(Of List(Of MediaDeckItemExtended))(items.Select(Function(i) New MediaDeckItemExtended(i)).ToList))
        End Function

        ''' <summary>The decks here are the items' own category attributes, so there is no separate deck list to fall out of step: True once a database is open.</summary>
        Public Function CheckDeckIntegrityAsync(stationId As Integer, itemType As MediaItemTypes, silentMode As Boolean) As Task(Of Boolean)
            Return Task.FromResult(Database IsNot Nothing)
        End Function

        Public Function ShuffleDeckItemsAsync(stationId As Integer, itemType As MediaItemTypes, categoryNumber As Integer, silentMode As Boolean) As Task(Of List(Of Tuple(Of Integer, Integer)))
            Return Task.FromResult(New List(Of Tuple(Of Integer, Integer)))
        End Function

        Public Function SquashDeckAsync(stationId As Integer, itemType As MediaItemTypes, categoryNumber As Integer, silentMode As Boolean) As Task(Of Boolean)
            Return Task.FromResult(False)
        End Function

        Public Function WriteDeckItemSchedulingChangesAsync(items As List(Of MediaDeckItem), silentMode As Boolean) As Task(Of Boolean)
            Return Task.FromResult(False)
        End Function

    End Class

End Namespace
