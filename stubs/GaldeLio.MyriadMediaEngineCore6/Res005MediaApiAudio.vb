' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library (media engine core and its
' Multimedia6 audio helpers, not served by any registry): the audio calls of part 005's media Web
' API when it finalises an upload (MediaController.FinaliseUploadAndPreview): the shorter forms of the WAV scan and copy
' in Res005CoreMedia.vb (NAudio.Core), which a file it cannot read fails.
Imports GaldeLio.Common6

Namespace GaldeLio.Multimedia6

    Partial Public Class AudioFormat
        ''' <summary>The bit rate of a compressed format, in kbit/s (0: not compressed).</summary>
        Public Property BitRate As Integer
    End Class

    Partial Public Class ScanFileForLevels
        Public Function ScanFile(fileName As String, thresholddB As Double) As BooleanResult
            Return ScanFile(fileName, thresholddB, Nothing, Nothing)
        End Function
    End Class

    Partial Public Class CopyAudioFileNAudio
        ''' <summary>Whether the copy also measures the levels of the file it writes (LevelsSummary).</summary>
        Public Property ScanForLevelSummary As Boolean
        ''' <summary>The levels measured by the last copy (Nothing: none measured).</summary>
        Public Property LevelsSummary As MyriadMediaEngineCore6.LevelsSummaryInfo
        Private ReadOnly _SilentMode As Boolean

        Public Sub New()
        End Sub

        Public Sub New(silentMode As Boolean)
            _SilentMode = silentMode
        End Sub

        Public Function CopyAudioFile(source As String, destination As String, params As CopyAudioFileParams) As CopyResultEnum
            Return CopyAudioFile(source, destination, params, _SilentMode)
        End Function
    End Class

    Public Module Res005MediaApiAudioFiles
        ''' <summary>The file extension of an audio format, with its dot (as MultimediaMethods gives it).</summary>
        Public Function GetAudioFileExtension(formatType As AudioFormat.FormatTypeEnum) As String
            Return MultimediaMethods.GetAudioFileExtension(formatType)
        End Function
    End Module

End Namespace
