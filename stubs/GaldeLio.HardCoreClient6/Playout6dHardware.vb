' Stand-in for the maker's GaldeLio.HardCoreClient6 library (client of the HardCore hardware server),
' which no registry serves: the line event that part 001 (the playout engine daemon) handles. No
' hardware server runs here, so no event is ever raised.
Namespace GaldeLio.HardCoreClient6

    ''' <summary>A change of state of a hardware input line.</summary>
    Public Class HardwareEvent
        Public Property IsOn As Boolean
    End Class

End Namespace
