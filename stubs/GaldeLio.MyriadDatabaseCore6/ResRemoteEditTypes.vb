' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): types
' the remote edit server (part 005) keeps per connection -- the attribute copier, a news user, a
' station's settings -- and the hidden-name cloud account client (GarnoBex), whose service cannot
' be reached here: it reads no station information.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MediaItemAttributeCopier
    End Class

    Partial Public Class MyriadNewsUserInfo
        Public Property LoginName As String = ""
        Public Property DisplayName As String = ""
    End Class

    Partial Public Class StationSettings
        Public Property StationId As Integer
    End Class

    Partial Public Class GarnoBex

        Public Enum MyriadCloudSubscriptionEnum
            None = 0
        End Enum

        Public Class StationAnywhereInformation
            Public Property AnywhereAPIKey As String = ""
            Public Property AnywhereCloudSiteName As String = ""
        End Class

        ''' <summary>The cloud account service is not reachable here: the answer carries no information.</summary>
        Public Shared Function ReadStationAnywhereInformationAsync(apiKey As String) As Task(Of ObjectResult(Of StationAnywhereInformation))
            Return Task.FromResult(New ObjectResult(Of StationAnywhereInformation) With {.FailMessage = "The cloud account service is not reachable."})
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>A media file being sent to or from a remote client.</summary>
    Public Interface IMediaFileTransfer
        Inherits IDisposable
    End Interface

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadMedia

        ''' <summary>The title a media item's file is shown under: its media id.</summary>
        Public Shared Function GetMediaItemFileTitle(mediaId As Integer) As String
            Return mediaId.ToString(Globalization.CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadMedia

        <Flags>
        Public Enum WriteArtistGroupFlags
            None = 0
        End Enum

    End Class

    Partial Public Class StationSettings

        ''' <summary>A station's AI voice-link settings.</summary>
        Partial Public Class AiVoiceLinkSettingsClass
            Public Enum VoiceSourceEnum
                None
                ElevenLabs
                Azure
                local
            End Enum
            Public Property VoiceSource As VoiceSourceEnum
        End Class

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Schedule

    Partial Public Class Storage

        <Flags>
        Public Enum WriteFlags
            None = 0
        End Enum

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    <Flags>
    Public Enum MediaItemExtraInfoEnum
        None = 0
    End Enum


    Partial Public Class MyriadDatabaseBase

        ''' <summary>One attribute type a station uses.</summary>
        Partial Public Class AttributeType
            Public Property AttributeType As AttributeTypeInfo.AttributesTypeEnum
        End Class

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Media

    Partial Public Class IMedia

        ''' <summary>The items a media search found.</summary>
        Class SearchMediaResults
            Public Property Items As New MediaItems
        End Class

    End Class

End Namespace
