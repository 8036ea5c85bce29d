' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' station attribute counts part 005's hub reads (moved here from Res005CoreStart.vb unchanged).
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadDatabase

        ''' <summary>How many items carry each station attribute value.</summary>
        Public Class StationAttributeStats
            Public Property StationId As Integer
            Public Property CountsByAttribute As New Dictionary(Of Integer, Integer)
        End Class

        ''' <summary>No media library items carry attributes here: every count is empty.</summary>
        Public Function GetAllStationCharacteristicStats(stationId As Integer, forceUpdateStats As Boolean) As ObjectResult(Of StationAttributeStats)
            Return New ObjectResult(Of StationAttributeStats)(New StationAttributeStats With {.StationId = stationId})
        End Function

        ''' <summary>No media item carries station attributes here: none use it.</summary>
        Public Function ReadItemCountUsingStationAttribute(stationId As Integer, itemType As Object, attributeType As Object, attributeNumber As Integer, silentMode As Boolean) As Integer
            Return 0
        End Function

    End Class

End Namespace
