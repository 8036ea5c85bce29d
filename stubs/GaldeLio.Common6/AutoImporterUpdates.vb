' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the software
' update settings that part 004's tools settings (ToolsSharedSettings) store as JSON. Plain data.
Namespace GaldeLio.Common6.Updates

    Public Enum CheckFrequencyEnum
        Never
        Daily
        Weekly
        Monthly
        InitialOnly
    End Enum

    Partial Public Class UpdatesSettings

        Public Property IsEnabled As Boolean
        Public Property CheckFrequency As CheckFrequencyEnum

    End Class

    ''' <summary>The update settings of a Myriad program, and whether they have been stored.</summary>
    Partial Public Class MyriadUpdateSettings

        Public Property Settings As New UpdatesSettings
        Public Property IsSettingsConfigured As Boolean

    End Class

End Namespace
