' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6.UI library (media engine settings
' window and window colours), which no registry serves: what part 006 (the settings program) uses.
Imports System.Windows

Namespace GaldeLio.MyriadMediaEngineCore6.UI

    Partial Public Class MediaEngCoreUIShared

        Public Shared Property DebugConfig As GaldeLio.Common6.DebugConfig

        Public Shared Sub SetDebugMode(config As GaldeLio.Common6.DebugConfig)
            DebugConfig = config
        End Sub

        ''' <summary>Gives the window the colours of the current theme (the WPF defaults here).</summary>
        Public Shared Sub SetWindowColors(window As Window)
        End Sub

    End Class

    ''' <summary>Edits a profile's media engine settings.</summary>
    Public Class MediaEngineSettingsWindow
        Inherits Window

        Public Class SettingsWindowParams
        End Class

        Public ReadOnly Property Settings As New MediaEngineSettings

        Public Sub New(applicationType As MediaEngineSettings.LoadProfileAppTypeEnum, params As SettingsWindowParams, profileName As String, title As String)
            Settings.LoadProfile(applicationType, profileName, Nothing, True)
        End Sub

    End Class

End Namespace
