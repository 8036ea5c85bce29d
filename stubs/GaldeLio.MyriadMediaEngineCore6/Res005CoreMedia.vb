' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 and GaldeLio.Multimedia6 libraries (not
' served by any registry): the media members part 005's hub core reaches for when it normalises an
' item or resolves what an item plays. No audio engine is here: files are not scanned or copied
' (those calls fail saying so), nothing resolves; the level and decibel arithmetic is done for real.
Imports GaldeLio.Common6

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

        Public Function RoundValuesToDecimalPlaces(places As Integer) As LevelsSummaryInfo
            Return New LevelsSummaryInfo With {.PeakdB = Math.Round(PeakdB, places), .LoudnessdB = Math.Round(LoudnessdB, places)}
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

    ''' <summary>Scans an audio file for its levels: no decoder is here, so a scan fails saying so.</summary>
    Public Class ScanFileForLevels
        Public ReadOnly Property Levels As MyriadMediaEngineCore6.LevelsSummaryInfo

        Public Function ScanFile(fileName As String, thresholddB As Double, progress As Object, cancellation As Object) As BooleanResult
            Return New BooleanResult(False, "No audio decoder is available to scan the file")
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

        ''' <summary>No audio encoder is here: nothing is copied.</summary>
        Public Function CopyAudioFile(source As String, destination As String, params As CopyAudioFileParams, silentMode As Boolean) As CopyResultEnum
            Return CopyResultEnum.Failed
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
        Public Property ItemAttributes As New List(Of ItemAttributeBase)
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
