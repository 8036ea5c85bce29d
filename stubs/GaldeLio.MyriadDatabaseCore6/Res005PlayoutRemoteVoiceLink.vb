' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): what part
' 005's hub asks of a log item and an AI voice link when it writes a voice link's script (PlayoutRemote
' .QaeItemsAndAiVoiceLinkScript): the item's hour and how the link's script is made. Plain data.
Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class LogItem
        ''' <summary>The hour the item is in (yyyyMMddHH, a function so serialisers leave it out); 0 when it has no place.</summary>
        Public Function SequenceBase() As Long
            Return If(ItemSequence?.SequenceBase, 0)
        End Function
    End Class

    Partial Public Class AiVoiceLinkItem

        ''' <summary>How the voice link's script is made.</summary>
        Public Class ScriptParams
            Public Property UseManualScript As Boolean
            Public Property UseGptScript As Boolean
        End Class

        Public Property Params As New ScriptParams

    End Class

End Namespace
