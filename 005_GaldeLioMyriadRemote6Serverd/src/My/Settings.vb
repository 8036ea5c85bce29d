' The program's user settings (My.Settings), as Visual Basic's settings designer writes them: the
' two the code uses, kept in user.config.
Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        ''' <summary>
        ''' Synchronized wraps the single instance so that concurrent reads and writes of settings
        ''' from different threads are serialized.
        ''' </summary>
        Private Shared ReadOnly defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>True until the settings of an earlier version have been carried over.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property UpgradeRequired() As Boolean
            Get
                ' The settings indexer looks values up by property name, so the key string must
                ' match the property name exactly, or the lookup throws.
                Return CType(Me("UpgradeRequired"), Boolean)
            End Get
            Set(value As Boolean)
                Me("UpgradeRequired") = value
            End Set
        End Property

        ''' <summary>
        ''' User-scoped with an empty default, so it reads as an empty string until a value is
        ''' assigned.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property LastIconsExportVersion() As String
            Get
                Return CType(Me("LastIconsExportVersion"), String)
            End Get
            Set(value As String)
                ' Assigning only changes the in-memory value; it reaches user.config only when the
                ' settings are saved.
                Me("LastIconsExportVersion") = value
            End Set
        End Property

    End Class

    <Global.Microsoft.VisualBasic.HideModuleName(), Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As MySettings
            Get
                ' My.Settings resolves through this property to the one shared, synchronized
                ' instance, so every caller sees the same values.
                Return MySettings.Default
            End Get
        End Property

    End Module

End Namespace
