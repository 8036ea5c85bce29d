' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): result members the
' remote edit server's media Web API (part 005, MediaController pieces) sets.
Namespace GaldeLio.Common6

    Partial Public Class GuidResult
        ''' <summary>The ids of other work the outcome concerns (for example the tasks that block it).</summary>
        Public Property RelatedGuids As List(Of Guid)
    End Class

End Namespace
