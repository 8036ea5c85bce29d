' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library, which no registry serves: what part
' 001's PLAYERS commands (Processor.PlayersCommands) ask of the command processor's base: a debug line written
' with Debug(text), beside Debug() giving the debug log the other pieces call (Debug.EnterMethod ...),
' and a player's status as the Status verb answers it (plain data).
Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadPlayoutCore6.Commands

    Partial Public MustInherit Class ProcessorBase

        ''' <summary>Writes a debug line.</summary>
        Protected Sub Debug(text As String)
            BRDebug.Append(text)
        End Sub

        ''' <summary>The shared debug log.</summary>
        Protected Function Debug() As DebugLogger
            Return BRDebug
        End Function

    End Class

    ''' <summary>A player's state, as the PLAYERS Status verb lists it.</summary>
    Public Class PlayerStatusResult
        Public Property PlayerReference As Integer
        Public Property Status As MediaPlayerState.StatusEnum
        Public Property MediaId As Integer
        Public Property ItemTitle As String = ""
        Public Property PreviewMode As Boolean
        Public Property CurrentVolume As Single

        Public Sub New(player As MediaPlayerBase)
            PlayerReference = player.Reference
            Status = player.State.Status
            MediaId = player.MediaId
            ItemTitle = If(player.State.MediaItem?.ItemTitle, "")
            PreviewMode = player.PreviewMode
            CurrentVolume = player.CurrentVolume
        End Sub
    End Class

End Namespace
