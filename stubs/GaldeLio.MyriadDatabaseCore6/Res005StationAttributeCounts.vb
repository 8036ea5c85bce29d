' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' station attribute counts part 005's hub reads, counted from the attributes the media store's items
' carry for the station.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadDatabase

        ''' <summary>How many items carry each station attribute value.</summary>
        Public Class StationAttributeStats
            Public Property StationId As Integer
            Public Property CountsByAttribute As New List(Of ItemCountByAttributeStructure)
        End Class

        ''' <summary>How many items carry each attribute value at the station, by attribute type and number.</summary>
        Public Function GetAllStationCharacteristicStats(stationId As Integer, forceUpdateStats As Boolean) As ObjectResult(Of StationAttributeStats)
            Return New ObjectResult(Of StationAttributeStats)(New StationAttributeStats With {.StationId = stationId, .CountsByAttribute = Media.ItemCountsByAttribute(stationId, Nothing)})
        End Function

        ''' <summary>How many items of the type (any type for All) carry the attribute number at the station.</summary>
        Public Function ReadItemCountUsingStationAttribute(stationId As Integer, itemType As Object, attributeType As Object, attributeNumber As Integer, silentMode As Boolean) As Integer
            Return Media.ItemsWithStationAttributes(stationId).Where(Function(i) (CInt(itemType) = MediaItemTypes.All OrElse CInt(i.ItemType) = CInt(itemType)) AndAlso
                                                                         i.GetAttributeNumbers(stationId, CInt(attributeType)).Contains(attributeNumber)).Count
        End Function

    End Class

    Partial Public Class MyriadMedia

        ''' <summary>The items that carry attributes for the station.</summary>
        Friend Function ItemsWithStationAttributes(stationId As Integer) As List(Of MediaItem)
            Return _Items.Values.Where(Function(i) i.ItemAttributes.Any(Function(a) a.StationId = stationId)).ToList
        End Function

    End Class

End Namespace
