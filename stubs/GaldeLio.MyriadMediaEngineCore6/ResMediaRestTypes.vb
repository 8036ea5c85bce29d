' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library (not served by any registry): the
' item attribute's type and number, which the remote edit server's media Web API (part 005,
' MediaController pieces) builds search conditions from and reads off an item. Plain data.
Namespace GaldeLio.MyriadMediaEngineCore6

    Partial Public Class ItemAttributeBase
        Public Property AttributeType As AttributeTypeInfo.AttributesTypeEnum
        Public Property AttributeNumber As Integer
    End Class

    Partial Public Class ItemAttribute

        Public Sub New()
        End Sub

        Public Sub New(stationId As Integer, attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeLevel As Integer, attributeNumber As Integer)
            Me.StationId = stationId
            Me.AttributeType = attributeType
            Me.AttributeLevel = attributeLevel
            Me.AttributeNumber = attributeNumber
        End Sub
    End Class

End Namespace

Namespace GaldeLio.MyriadMediaEngineCore6

    Partial Public Class MediaImage
        ''' <summary>Where the image of the kind is kept: the thumbnails' own files, else the image itself.</summary>
        Public Function GetLocation(imageType As ImageTypeEnum) As String
            Select Case imageType
                Case ImageTypeEnum.SmallThumbnail : If SmallThumbnailLocation > "" Then Return SmallThumbnailLocation
                Case ImageTypeEnum.LargeThumbnail : If MediumThumbnailLocation > "" Then Return MediumThumbnailLocation
            End Select
            Return Location
        End Function
    End Class

End Namespace
