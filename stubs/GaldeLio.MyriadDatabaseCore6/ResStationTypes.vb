' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): plain
' data that part 005's station hub pieces pass: station read parameters and the child-attribute
' query.
Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadDatabaseBase
        ''' <summary>Which stations a station read returns: a type and whether enabled, each optional.</summary>
        Public Class ReadStationsParams
            Public Property StationType As StationInfo.StationTypeEnum?
            Public Property IsEnabled As Boolean?
        End Class
    End Class

    ''' <summary>The child attributes in use under one parent attribute of a station.</summary>
    Public Class ReadActiveChildAttributesParams
        Public Property StationId As Integer
        Public Property ItemType As MyriadCore6.MediaItemTypes
        Public Property ParentAttributeType As Integer
        Public Property ParentAttributeNumber As Integer
        Public Property ChildAttributeType As Integer
        Public Sub New()
        End Sub
        Public Sub New(stationId As Integer, itemType As MyriadCore6.MediaItemTypes, parentAttributeType As Integer, parentAttributeNumber As Integer, childAttributeType As Integer)
            Me.StationId = stationId
            Me.ItemType = itemType
            Me.ParentAttributeType = parentAttributeType
            Me.ParentAttributeNumber = parentAttributeNumber
            Me.ChildAttributeType = childAttributeType
        End Sub
    End Class

End Namespace
