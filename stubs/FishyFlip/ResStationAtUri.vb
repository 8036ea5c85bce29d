' Stand-in for FishyFlip (a Bluesky client, not served here): an AT URI's text as part 005's Bluesky
' list reads it.
Namespace FishyFlip.Models

    Partial Public Class ATUri
        Public ReadOnly Property Href As String
            Get
                Return Value
            End Get
        End Property
    End Class

End Namespace
