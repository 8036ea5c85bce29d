' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the progress list
' a task reports, as the remote edit server (part 005) passes it on -- each action's place in the
' list. Plain data.
Namespace GaldeLio.Common6

    Partial Public Class ProgressClass
    End Class

    Partial Public Class ProgressItem
        ''' <summary>The action's place in its progress list.</summary>
        Public Property SequenceIndex As Integer
    End Class

End Namespace
