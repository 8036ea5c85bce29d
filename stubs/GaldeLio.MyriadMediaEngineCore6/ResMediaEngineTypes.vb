' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library (not served by any registry): the
' media item's library data as the remote edit server (part 005) reads, sends and updates it --
' titles, attributes, levels, loops, related and bound items, image kinds, status flags, and the
' station attribute values, and audio formats by file name. Plain data.
Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadMediaEngineCore6

    ''' <summary>A cue sheet's text to read now-playing items from.</summary>
    Public Class ParseCueFileParams
        Public Property FileContents As String = ""
    End Class

    ''' <summary>One track of a cue sheet.</summary>
    Public Class MediaNowPlayingItem
        Public Property Title As String = ""
        Public Property Artist As String = ""
        Public Property Start As TimeSpan
    End Class

    ''' <summary>A custom field a media item can carry.</summary>
    Public Class MediaCustomFieldType
        Public Property Reference As Integer
        Public Property Name As String = ""
    End Class

    ''' <summary>How an item ends.</summary>
    Public Enum MediaEndingEnum
        Unknown = EndingTypeEnum.Unknown
        Fade = EndingTypeEnum.Fade
        Cold = EndingTypeEnum.Cold
    End Enum

    ''' <summary>A title an item can carry (titles are kept once and shared).</summary>
    Public Class ItemTitleInfo
        Public Sub New()
        End Sub

        Public Sub New(itemTitleId As Integer, itemTitle As String)
            Me.ItemTitleId = itemTitleId
            Me.ItemTitle = If(itemTitle, "")
        End Sub

        Public Property ItemTitleId As Integer
        Public Property ItemTitle As String = ""
    End Class

    ''' <summary>One attribute of an item, for all stations (0) or one, with its scheduling values.</summary>
    Partial Public Class ItemAttributeBase
        Public Property StationId As Integer
        Public Property AttributeIndex As Integer
        Public Property AttributeLevel As Integer
        Public Property InPacket As Integer
        Public Property ThrowDepth As Integer
        Public Property ThrowCount As Integer
    End Class

    ''' <summary>An item attribute as a media item holds it and callers make it: one of a plain attribute type.</summary>
    Partial Public Class ItemAttribute
        Inherits SimpleItemAttribute
    End Class

    ''' <summary>An attribute that is a type and a number (a category, a gender...).</summary>

    ''' <summary>An item's measured levels, per channel.</summary>
    Partial Public Class LevelsSummaryInfo
        Public Property LeftMaxdB As Single?
        Public Property RightMaxdB As Single?
        Public Property LeftRMSClassic As Single?
        Public Property RightRMSClassic As Single?
    End Class

    ''' <summary>An item's levels as sent to a client.</summary>
    Public Class LevelInfo
        Public Property CustomGaindB As Single?
        Public Property LeftMaxdB As Single?
        Public Property RightMaxdB As Single?
        Public Property LeftRMSClassic As Single?
        Public Property RightRMSClassic As Single?
    End Class

    ''' <summary>A loop marker in an item.</summary>
    Public Class MediaLoopTiming
        Inherits MediaTiming
        Public Property JumpToEnd As Boolean
    End Class

    ''' <summary>An item's related items (a rotator's list) as sent to a client.</summary>
    Public Class RelatedItemsInfo
        Public Property RelatedMediaItems As New List(Of Integer)
        Public Property SelectedRelatedMediaItemIndex As Integer?
    End Class

    ''' <summary>The item another item is bound to, and where.</summary>
    Public Class BoundItemInfo
        Public Property BoundItemMediaId As Integer
        Public Property BoundItemPosition As Integer
    End Class

    Partial Public Class MediaItem
        <Flags>
        Public Enum ItemStatusFlags
            None = 0
            Imported = 1
        End Enum

        ''' <summary>The text colour an item has unless one is set.</summary>
        Public Shared ReadOnly Property DefaultTextColor As Integer = 0

        Public Property ExternalReference As String = ""
        Public Property AlbumTitle As String = ""
        Public Property MusicBrainzId As String = ""
        Public Property OutCue As String = ""
        Public Property TimeStretchOption As Integer
        Public Property CreatedDateTime As Date?
        Public Property StartDateTime As Date?
        Public Property EndDateTime As Date?
        Public Property MostRecentPlayDateTimeUtc As Date?
        Public Property ItemStatusReference As String = ""
        Public Property BoundItemMediaId As Integer
        Public Property BoundItemPosition As Integer
        Public Property NowPlayingItems As New List(Of MediaNowPlayingItem)
        ''' <summary>Whether and when each station (by id) may schedule the item.</summary>
        Public Property ItemScheduling As New Dictionary(Of Integer, ItemSchedulingInfo)
    End Class

    ''' <summary>Whether a station may schedule an item, and its restricted hours by day of the week.</summary>
    Public Class ItemSchedulingInfo
        Public Property SchedulingInhibited As Boolean
        Public Property DayHourRestrictions As New Dictionary(Of DayOfWeek, DayHourRestriction)
    End Class

    ''' <summary>The restricted hours of one day, as a bit mask (bit n: hour n).</summary>
    Public Class DayHourRestriction
        Public Property Hours As Integer

        Public Function GetDayHourRestrictionValue() As Integer
            Return Hours
        End Function

        Public Sub SetDayHourRestrictionValue(value As Integer)
            Hours = value
        End Sub
    End Class

    Partial Public Class ArtistInfo
        Public Sub New()
        End Sub

        Public Sub New(artistId As Integer, artistName As String)
            Me.ArtistId = artistId
            Me.ArtistName = If(artistName, "")
        End Sub
    End Class

    Partial Public Class CopyrightInfo
        Public Property Address As String = ""
        Public Property License As String = ""
        Public Property Lyricist As String = ""
        Public Property PRS As String = ""
    End Class

End Namespace

Namespace GaldeLio.Multimedia6

    Public Module AudioFileNameExtensions
        ''' <summary>The audio format a file's extension names (Unknown for any other).</summary>
        <Runtime.CompilerServices.Extension>
        Public Function GetAudioFormatTypeFromFileExtension(fileName As String) As AudioFormat.FormatTypeEnum
            Select Case IO.Path.GetExtension(If(fileName, "")).TrimStart("."c).ToLowerInvariant
                Case "opus" : Return AudioFormat.FormatTypeEnum.Opus
                Case "ogg" : Return AudioFormat.FormatTypeEnum.OggOpus
                Case "aac", "m4a" : Return AudioFormat.FormatTypeEnum.Aac
                Case "edl" : Return AudioFormat.FormatTypeEnum.EDL
                Case Else : Return AudioFormat.FormatTypeEnum.Unknown
            End Select
        End Function
    End Module

End Namespace

Namespace GaldeLio.Multimedia6

    Partial Public NotInheritable Class MultimediaMethods
        ''' <summary>The audio formats a media file can be stored in.</summary>
        Public Enum AudioFormatEnum
            Unknown = AudioFormat.FormatTypeEnum.Unknown
            Opus = AudioFormat.FormatTypeEnum.Opus
            Aac = AudioFormat.FormatTypeEnum.Aac
            EDL = AudioFormat.FormatTypeEnum.EDL
            OggOpus = AudioFormat.FormatTypeEnum.OggOpus
        End Enum

        Public Shared Function GetAudioFormatTypeFromFileExtension(fileName As String) As AudioFormatEnum
            Return CType(AudioFileNameExtensions.GetAudioFormatTypeFromFileExtension(fileName), AudioFormatEnum)
        End Function
    End Class

End Namespace
