' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library, which no registry serves: a point
' of a media item's volume envelope, which part 001's LOG commands clear on a log item. Plain data.
Namespace GaldeLio.MyriadMediaEngineCore6

    ''' <summary>A point of a media item's volume envelope.</summary>
    Public Class MediaVolumePoint
        Public Property Position As TimeSpan
        Public Property Volume As Double
    End Class

End Namespace
