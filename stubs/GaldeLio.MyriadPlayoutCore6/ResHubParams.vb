' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (not served by any registry): the
' parameters of the remote edit hub's log calls, as part 005 reads them. Plain data.
Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadPlayoutCore6.Connections.RES

    ''' <summary>What to add as a new hour of a station's log.</summary>
    Partial Public Class AddLogHourParams
        Public Property StationId As Integer
        Public Property HourDateTimeUtc As Date
        Public Property LogItems As List(Of LogItem)
        Public Property ResolveIds As Boolean
        Public Property ActionLogNotes As String = ""
        Public Property AddToHistory As Boolean
        Public Property InhibitAutoUpdateLastModified As Boolean
        Public Property UpdateTiming As Boolean
    End Class

End Namespace
