' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the AI
' voice-link types and log members that part 001's AI command piece uses. The voice services (Azure,
' ElevenLabs, local voices) and the GPT chat service are not reachable from here: no voice provider
' is made, no script or audio is generated, and no chat answer comes back.
Imports System.Threading

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class StationSettings

        Partial Public Class AiVoiceLinkSettingsClass
            Public Enum GptSourceEnum
                None
            End Enum
            Public Property VoiceRate As Double
            Public Property AzureVoiceReference As String = ""
            Public Property AzureVoiceStyle As String = ""
            Public Property ElevenLabsVoiceReference As String = ""
            Public Property LocalVoiceReference As String = ""
            Public Property GptSource As GptSourceEnum
        End Class

        ''' <summary>The station's AI voice-link settings (none set: no voice source).</summary>
        Public Property aiVoiceLink As New AiVoiceLinkSettingsClass

    End Class

    ''' <summary>A station's default voice: its source, reference, style and rate.</summary>
    Public Class DefaultVoiceInformation
        Public Property VoiceSource As StationSettings.AiVoiceLinkSettingsClass.VoiceSourceEnum
        Public Property VoiceRate As Double
        Public Property VoiceReference As String = ""
        Public Property VoiceStyle As String = ""
    End Class

    ''' <summary>One voice a provider offers.</summary>
    Public Class VoiceInfo
        Public Property Name As String = ""
        Public Property Reference As String = ""
    End Class

    ''' <summary>The voices a provider offers for one locale.</summary>
    Public Class VoicesByLocale
        Public Property Locale As String = ""
        Public Property Voices As New List(Of VoiceInfo)
    End Class

    ''' <summary>A voice provider.</summary>
    Public MustInherit Class AiVoiceLinkGeneratorBase

        Public MustOverride Function GetAvailableVoicesAsync(refresh As Boolean, databaseName As String, stationId As Integer) As Task(Of GaldeLio.Common6.ObjectResult(Of List(Of VoicesByLocale)))

        ''' <summary>The voice of this name (any locale, case ignored), or Nothing.</summary>
        Public Shared Function GetVoiceInfoByName(name As String, voices As List(Of VoicesByLocale)) As VoiceInfo
            If voices Is Nothing Then Return Nothing
            Return voices.SelectMany(Function(l) l.Voices).FirstOrDefault(Function(v) String.Equals(v.Name, name, StringComparison.InvariantCultureIgnoreCase))
        End Function

    End Class

    Public NotInheritable Class AiVoiceLinkGeneratorFactory

        ''' <summary>The station's voice provider: Nothing, since no voice service is reachable from here.</summary>
        Public Shared Function GetVoiceLinkGenerator(database As MyriadDatabase, stationId As Integer, settings As StationSettings.AiVoiceLinkSettingsClass) As AiVoiceLinkGeneratorBase
            Return Nothing
        End Function

    End Class

    ''' <summary>One section of an AI voice link: its script and the voice to read it.</summary>
    Public Class AiVoiceLinkSection
        Public Property ScriptText As String = ""
        Public Property VoiceReference As String = ""
        Public Property Language As String = ""
        Public Property Speed As Double?

        Public Sub New(scriptText As String)
            Me.ScriptText = If(scriptText, "")
        End Sub

        Public Sub New(voiceReference As String, language As String, speed As Double?)
            Me.VoiceReference = If(voiceReference, "")
            Me.Language = If(language, "")
            Me.Speed = speed
        End Sub
    End Class

    ''' <summary>An AI voice link made for a log item: its sections.</summary>
    Public Class AiVoiceLinkItem
        Public Property LogItem As LogItem
        Public Property Sections As New List(Of AiVoiceLinkSection)

        Public Sub New(logItem As LogItem)
            Me.LogItem = logItem
        End Sub

        ''' <summary>The sections' scripts, one after another.</summary>
        Public Function GetScriptText() As String
            Return String.Join(" ", Sections.Select(Function(s) s.ScriptText).Where(Function(s) s > ""))
        End Function
    End Class

    Partial Public Class LogItem

        Public Sub New()
        End Sub

        Public Sub New(referenceDateTimeUtc As Date)
            Me.ReferenceDateTimeUtc = referenceDateTimeUtc
        End Sub

    End Class

    Partial Public Class MyriadDatabaseBase
        ''' <summary>The database's name (none is opened by name here).</summary>
        Public Property DatabaseName As String = ""
    End Class

    Partial Public Class MyriadLog

        Public Enum GenerateAiVoiceLinkScriptReason
            Unknown
            SendCommand
        End Enum

        ''' <summary>The script placeholders for the next item; none are known here.</summary>
        Public Shared ReadOnly Property NextItemPrefixes As New List(Of String)

        ''' <summary>Fills in the voice link's script; no AI service is reachable, so it fails.</summary>
        Public Function GenerateAiVoiceLinkScriptAsync(logItem As LogItem, item As AiVoiceLinkItem, progress As Object, saveScript As Boolean, silentMode As Boolean,
                                                       renderScript As Boolean, reason As GenerateAiVoiceLinkScriptReason, user As Object) As Task(Of GaldeLio.Common6.BooleanResult)
            Return Task.FromResult(New GaldeLio.Common6.BooleanResult(False, "No AI voice-link service is reachable from here."))
        End Function

        ''' <summary>Makes the voice link's audio; no voice service is reachable, so none is made.</summary>
        Public Function GenerateAiVoiceLinkMediaAsync(logItem As LogItem, item As AiVoiceLinkItem, progress As Object) As Task(Of GaldeLio.Common6.ObjectResult(Of MediaItem))
            Return Task.FromResult(New GaldeLio.Common6.ObjectResult(Of MediaItem)(Nothing, "No AI voice service is reachable from here."))
        End Function

        ''' <summary>Asks the GPT chat service; it is not reachable from here, so the answer is empty.</summary>
        Public Function GetOpenAiChatResponseAsync(settings As StationSettings.AiVoiceLinkSettingsClass, prompt As String, systemPrompt As String, silentMode As Boolean,
                                                   progress As Object, cancellationToken As CancellationToken) As Task(Of String)
            Return Task.FromResult("")
        End Function

    End Class

End Namespace
