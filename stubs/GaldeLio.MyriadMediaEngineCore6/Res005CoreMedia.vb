' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 and GaldeLio.Multimedia6 libraries (not
' served by any registry): the media members part 005's hub core reaches for when it normalises an
' item or resolves what an item plays. WAV files are read and written with NAudio.Core: a scan
' measures a file's peak and RMS levels, a copy writes a 16-bit WAV file at a gain (to the
' normalisation level when asked) and can measure what it wrote; a file NAudio.Core cannot read
' (MP3, AAC, Opus) fails. Nothing resolves; the level and decibel arithmetic is done for real.
Imports GaldeLio.Common6
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

Namespace GaldeLio.MyriadMediaEngineCore6

    ''' <summary>
    ''' The media engine's exit codes, named through the namespace (MyriadMediaEngineCore6.ExitCodesEnum);
    ''' kept in a module so that the parts' unqualified ExitCodesEnum stays the common library's.
    ''' </summary>
    <Microsoft.VisualBasic.HideModuleName>
    Public Module MediaEngineExitCodes
        ''' <summary>How a start of the engine ended (Starting: the engine is up and running on).</summary>
        Public Enum ExitCodesEnum
            Starting = 0
            Failed = 1
        End Enum
    End Module

    Partial Public Class MediaEngCoreShared

        ''' <summary>No rotation or scheduling data is here: an item plays itself.</summary>
        Public Shared Function ResolveActualMediaToPlay(item As MediaItem, stationId As Integer, attributesStationId As Integer, validForDateTimeUtc As Date?, randomGeneratorSeed As Integer) As MyriadDatabaseCore6.ResolveActualMediaToPlayResults
            If item Is Nothing Then Return Nothing
            Return New MyriadDatabaseCore6.ResolveActualMediaToPlayResults With {.MediaId = item.MediaId, .ItemToPlay = item}
        End Function

        ''' <summary>The images here carry nothing a client may not see, so the image is sent as read.</summary>
        Public Shared Sub SanitiseMediaImage(image As MediaImage)
        End Sub

    End Class

    ''' <summary>An item's measured levels (peak and loudness, in dB).</summary>
    Public Class LevelsSummaryInfo
        Public Property PeakdB As Double
        Public Property LoudnessdB As Double

        ''' <summary>A copy with every level rounded to the places.</summary>
        Public Function RoundValuesToDecimalPlaces(places As Integer) As LevelsSummaryInfo
            Dim round = Function(v As Single?) If(v.HasValue, CSng(Math.Round(v.Value, places)), v)
            Return New LevelsSummaryInfo With {.PeakdB = Math.Round(PeakdB, places), .LoudnessdB = Math.Round(LoudnessdB, places),
                .LeftMaxdB = round(LeftMaxdB), .RightMaxdB = round(RightMaxdB), .LeftRMSClassic = round(LeftRMSClassic), .RightRMSClassic = round(RightRMSClassic)}
        End Function

        ''' <summary>The gain in dB that brings these levels to the level: their peak, or their loudness, by the mode.</summary>
        Public Function GetGainTodB(leveldB As Double, mode As Integer) As Single
            Return CSng(leveldB - If(mode = Multimedia6.NormalisationModeEnum.Peak, PeakdB, LoudnessdB))
        End Function
    End Class

    Partial Public Class MediaLevels
        Public Property LevelsSummary As LevelsSummaryInfo
    End Class

    ''' <summary>A media item's levels as a new item gets them.</summary>
    Public Class MediaItemLevels
        Inherits MediaLevels
    End Class

End Namespace

Namespace GaldeLio.Multimedia6

    ''' <summary>What a normalisation brings to its level: the peak, or the loudness (the RMS level of all channels).</summary>
    Public Enum NormalisationModeEnum
        Peak = 0
        Loudness = 1
    End Enum

    ''' <summary>Scans a WAV file for its levels with NAudio.Core.</summary>
    Public Class ScanFileForLevels
        Public ReadOnly Property Levels As MyriadMediaEngineCore6.LevelsSummaryInfo

        ''' <summary>Fills Levels from the file's samples; a failed result when NAudio.Core cannot read the file.</summary>
        Public Function ScanFile(fileName As String, thresholddB As Double, progress As Object, cancellation As Object) As BooleanResult
            Try
                Using reader As New WaveFileReader(fileName)
                    _Levels = Measure(reader.ToSampleProvider())
                End Using
                Return New BooleanResult(True)
            Catch ex As Exception
                Return New BooleanResult(False, ex.Message)
            End Try
        End Function

        ''' <summary>Each channel's peak and RMS level (a mono file's one channel is both left and right), the peak of all and the RMS level of all as the loudness.</summary>
        Friend Shared Function Measure(samples As ISampleProvider) As MyriadMediaEngineCore6.LevelsSummaryInfo
            Dim channels = samples.WaveFormat.Channels
            Dim peaks(channels - 1) As Double, squares(channels - 1) As Double, frames As Long
            Dim buffer(channels * 4096 - 1) As Single
            Dim read = samples.Read(buffer, 0, buffer.Length)
            While read > 0
                For i = 0 To read - 1
                    peaks(i Mod channels) = Math.Max(peaks(i Mod channels), Math.Abs(buffer(i)))
                    squares(i Mod channels) += buffer(i) * buffer(i)
                Next
                frames += read \ channels
                read = samples.Read(buffer, 0, buffer.Length)
            End While
            Dim dB = Function(level As Double) MultimediaApi.ConvertPercentageToDecibels(level)
            Dim rmsdB = Function(sum As Double, count As Long) CSng(dB(Math.Sqrt(sum / Math.Max(count, 1))))
            Dim right = Math.Min(1, channels - 1)
            Return New MyriadMediaEngineCore6.LevelsSummaryInfo With {
                .LeftMaxdB = CSng(dB(peaks(0))), .RightMaxdB = CSng(dB(peaks(right))),
                .LeftRMSClassic = rmsdB(squares(0), frames), .RightRMSClassic = rmsdB(squares(right), frames),
                .PeakdB = dB(peaks.Max), .LoudnessdB = rmsdB(squares.Sum, frames * channels)}
        End Function
    End Class

    Public NotInheritable Class MultimediaApi
        ''' <summary>The decibel value of a linear level (1 = 0 dB).</summary>
        Public Shared Function ConvertPercentageToDecibels(level As Double) As Double
            If level <= 0 Then Return Double.NegativeInfinity
            Return 20 * Math.Log10(level)
        End Function
    End Class

    Public NotInheritable Class MultimediaMethods
        ''' <summary>The file extension for an audio format type, with its dot: the one GetAudioFormatTypeFromFileExtension reads back as that type (".wav" for PCM and the rest).</summary>
        Public Shared Function GetAudioFileExtension(formatType As Object) As String
            Select Case CType(Convert.ToInt32(formatType, Globalization.CultureInfo.InvariantCulture), AudioFormat.FormatTypeEnum)
                Case AudioFormat.FormatTypeEnum.Opus : Return ".opus"
                Case AudioFormat.FormatTypeEnum.OggOpus : Return ".ogg"
                Case AudioFormat.FormatTypeEnum.Aac : Return ".aac"
                Case AudioFormat.FormatTypeEnum.EDL : Return ".edl"
                Case Else : Return ".wav"
            End Select
        End Function
    End Class

    ''' <summary>What an audio copy writes.</summary>
    Public Class CopyAudioFileParams
        Public Property DestinationFormat As AudioFormat
    End Class

    Partial Public Class CopyAudioFileNAudio
        Public Property AutoTop As Boolean
        Public Property Normalise As Boolean
        Public Property NormalisationMode As Integer
        Public Property NormalisationdB As Single

        ''' <summary>
        ''' Writes the source's audio to the destination as a 16-bit WAV file (NAudio.Core); with Normalise at the gain
        ''' that brings it to NormalisationdB by NormalisationMode, with ScanForLevelSummary measuring what it wrote
        ''' (LevelsSummary). Failed when the source cannot be read or the destination format is not WAV (no encoder here).
        ''' </summary>
        Public Function CopyAudioFile(source As String, destination As String, params As CopyAudioFileParams, silentMode As Boolean) As CopyResultEnum
            If MultimediaMethods.GetAudioFileExtension(If(params?.DestinationFormat?.FormatType, 0)) <> ".wav" Then Return CopyResultEnum.Failed
            Try
                Using reader As New WaveFileReader(source)
                    Dim gaindB = If(Normalise, ScanFileForLevels.Measure(reader.ToSampleProvider()).GetGainTodB(NormalisationdB, NormalisationMode), 0)
                    reader.Position = 0
                    WaveFileWriter.CreateWaveFile16(destination, New VolumeSampleProvider(reader.ToSampleProvider()) With {.Volume = CSng(10 ^ (gaindB / 20))})
                End Using
                If ScanForLevelSummary Then
                    Dim scan As New ScanFileForLevels
                    If scan.ScanFile(destination, 0, Nothing, Nothing).Result Then LevelsSummary = scan.Levels
                End If
                Return CopyResultEnum.Success
            Catch ex As Exception
                Return CopyResultEnum.Failed
            End Try
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>The media a log or media item resolves to when played (held here, where the media engine's resolver makes it).</summary>
    Partial Public Class ResolveActualMediaToPlayResults
        Public Property MediaId As Integer
        Public Property ItemToPlay As MyriadMediaEngineCore6.MediaItem
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>A list of media items, as a range, a search or an item's related items hold them.</summary>
    Partial Public Class MediaItems
        Inherits List(Of MyriadMediaEngineCore6.MediaItem)

        ''' <summary>The position of the item with the media id (-1 when none has it).</summary>
        Public Overloads Function IndexOf(mediaId As Integer) As Integer
            Return FindIndex(Function(i) i IsNot Nothing AndAlso i.MediaId = mediaId)
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadMediaEngineCore6

    Partial Public Class AttributeTypeInfo
        ''' <summary>The play-count attribute indexes (song writer, artist or singer, owner ...).</summary>
        Public Enum PlayCount
            SongWriter = 0
            ArtistSinger = 1
            Owner = 2
        End Enum
    End Class

    ''' <summary>An attribute value an item has, for all stations (0) or one.</summary>
    Public Class ItemAttributeBase
    End Class

    ''' <summary>An item attribute of a plain attribute type.</summary>
    Public Class SimpleItemAttribute
        Inherits ItemAttributeBase
    End Class

    Partial Public Class MediaItem
        ''' <summary>Which additional information the item was read with.</summary>
        Public Property InformationLevel As MyriadCore6.MediaItemAdditionalInfoEnum
        ''' <summary>The item's attributes at each station (0: all stations), held as ItemAttribute, the type callers make and cast to, so that JSON reads them back as such.</summary>
        Public Property ItemAttributes As New List(Of ItemAttribute)
    End Class

End Namespace

Namespace GaldeLio.MyriadMediaEngineCore6.Adverts

    ''' <summary>An advert in a break, as a traffic system writes or reads it (the break's time, the item, its title and the scheduler's reference).</summary>
    Public Class AdvertLogItem
        Public Property DateTimeUtc As Date
        Public Property MediaId As Integer
        Public Property AdvertTitle As String = ""
        Public Property SchedulerReference As String = ""
        Public Property Duration As TimeSpan
        Public Property Notes As String = ""
    End Class

End Namespace
