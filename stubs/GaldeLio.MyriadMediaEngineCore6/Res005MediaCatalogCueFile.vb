' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library (not served by any registry): the cue
' sheet reader part 005's ConnectionSr-Media.CountsDurationAndCueFile calls (CueFileReader.ReadFromStringAsync). It reads the
' sheet for real: each TRACK gives one item, with its TITLE, its PERFORMER (the sheet's when the track
' names none) and the start of its INDEX 01 (minutes:seconds:frames, 75 frames a second).
Imports System.Text.RegularExpressions
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadMediaEngineCore6

    Public NotInheritable Class CueFileReader

        Private Shared ReadOnly _Line As New Regex("^\s*(?<command>[A-Za-z]+)\s+(?<rest>.*?)\s*$")
        Private Shared ReadOnly _Index As New Regex("^(?<number>\d+)\s+(?<minutes>\d+):(?<seconds>\d+):(?<frames>\d+)$")

        Private Sub New()
        End Sub

        Public Shared Function ReadFromStringAsync(contents As String) As Task(Of ObjectResult(Of List(Of MediaNowPlayingItem)))
            Return Task.FromResult(New ObjectResult(Of List(Of MediaNowPlayingItem))(ReadFromString(contents)))
        End Function

        Private Shared Function ReadFromString(contents As String) As List(Of MediaNowPlayingItem)
            Dim items As New List(Of MediaNowPlayingItem)
            Dim sheetPerformer = ""
            Dim current As MediaNowPlayingItem = Nothing
            For Each line In If(contents, "").Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
                Dim m = _Line.Match(line)
                If Not m.Success Then Continue For
                Dim rest = m.Groups("rest").Value
                If rest.Length >= 2 AndAlso rest.StartsWith("""") AndAlso rest.EndsWith("""") Then rest = rest.Substring(1, rest.Length - 2)
                Select Case m.Groups("command").Value.ToUpperInvariant
                    Case "TRACK"
                        current = New MediaNowPlayingItem With {.Artist = sheetPerformer}
                        items.Add(current)
                    Case "TITLE"
                        If current IsNot Nothing Then current.Title = rest
                    Case "PERFORMER"
                        If current Is Nothing Then sheetPerformer = rest Else current.Artist = rest
                    Case "INDEX"
                        Dim index = _Index.Match(rest)
                        If current IsNot Nothing AndAlso index.Success AndAlso CInt(index.Groups("number").Value) = 1 Then
                            current.Start = TimeSpan.FromMinutes(CInt(index.Groups("minutes").Value)) + TimeSpan.FromSeconds(CInt(index.Groups("seconds").Value)) +
                                            TimeSpan.FromMilliseconds(CInt(index.Groups("frames").Value) * 1000.0 / 75)
                        End If
                End Select
            Next
            Return items
        End Function

    End Class

End Namespace
