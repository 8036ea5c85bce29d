' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library, which no registry serves: the media
' item members part 001's media Web API sets: a timing's start and end together, the media length's
' start, the sweeper flag, and keeping the item's timings inside its media length. Plain data.
Namespace GaldeLio.MyriadMediaEngineCore6

    Partial Public Class MediaLength
        Public Property Start As TimeSpan
    End Class

    Partial Public Class MediaTiming
        Public Sub SetStartAndEnd(start As TimeSpan, [end] As TimeSpan)
            Me.Start = start
            Me.End = [end]
        End Sub
    End Class

    Partial Public Class MediaItem

        Public Property IsSweeper As Boolean

        ''' <summary>Keeps the intro, hook and extro inside the media length (when the item has one).</summary>
        Public Sub CheckTimings()
            If MediaLength.End <= MediaLength.Start Then Return
            For Each timing In {Intro, Hook, Extro}
                timing.Start = ClampToLength(timing.Start)
                timing.End = ClampToLength(timing.End)
            Next
        End Sub

        Private Function ClampToLength(value As TimeSpan) As TimeSpan
            If value < MediaLength.Start Then Return MediaLength.Start
            If value > MediaLength.End Then Return MediaLength.End
            Return value
        End Function

    End Class

End Namespace
