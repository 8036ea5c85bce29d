' Stand-in for the maker's GaldeLio.SmoothStream6 library (wrapper of the native SMX audio
' library), which no registry serves: what part 001 (the playout engine daemon) calls. The native
' library does not exist here: starting and ending it change nothing, and its version reads 0.
Namespace GaldeLio.SmoothStream6

    Public NotInheritable Class SmoothStreamMethods

        Public Shared ReadOnly Property IsInitialised As Boolean

        Public Shared Sub InitialiseSmxLibrary(debugMode As Integer)
            _IsInitialised = True
        End Sub

        Public Shared Sub TerminateSmxLibrary()
            _IsInitialised = False
        End Sub

    End Class

    Public Class AudioPlayer

        ''' <summary>The native library's version (none is loaded here).</summary>
        Public Shared ReadOnly Property SMXVersion As Integer = 0

        ''' <summary>A player's position as the engine reports it.</summary>
        Public Class PositionNotifyEventArgs
            Inherits EventArgs
            Public Property Position As TimeSpan
        End Class

    End Class

End Namespace

Namespace GaldeLio.SmoothStream6

    ''' <summary>A recorder of the native audio library (not loaded here: nothing records).</summary>
    Public MustInherit Class AudioRecorderBase

        ''' <summary>Where and when a recording is to start.</summary>
        Public Class RecordFileParams
            Public Enum StartModeEnum
                NotSet = -1
                Immediate = 0
                LevelTrigger = 1
            End Enum
            Public Property Filename As String = ""
            Public Property StartMode As StartModeEnum
            Public Property LevelTriggerPercent As Integer
            Public Property DestinationFormat As Object
            Public Property WritePeakFile As Boolean
            Public Property RecordingTemporaryPath As String = ""
        End Class

    End Class

End Namespace
