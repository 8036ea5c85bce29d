' Stand-in for the maker's GaldeLio.MyriadCore6 library (not served by any registry): the progress of
' a media file conversion, as the remote edit hub (part 005) reports it. Plain data.
Namespace GaldeLio.MyriadCore6

    Partial Public Class ConversionProgress
        Public Property RequestGuid As String = ""
        Public Property Percent As Double
        Public Property IsComplete As Boolean
        Public Property Progress As Double
        Public Property Status As ConversionStatusEnum
    End Class

End Namespace
