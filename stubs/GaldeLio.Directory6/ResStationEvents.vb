' Stand-in for the maker's GaldeLio.Directory6 library (not served by any registry): the event
' shapes part 005's station pieces write to a station's history (an id, a level, a description
' with or without detail and a status). Plain data.
Namespace GaldeLio.Directory6

    Partial Public Class EventItem
        Public Sub New(eventId As Integer, eventLevel As Integer, description As String, detail As String, status As DirectoryEventStatusEnum)
            Me.New(eventId, eventLevel, $"{description} {detail}".Trim(), status)
        End Sub
        Public Sub New(eventId As Integer, eventLevel As Integer, description As String)
            Me.New(eventId, eventLevel, description, DirectoryEventStatusEnum.None)
        End Sub
    End Class

End Namespace
