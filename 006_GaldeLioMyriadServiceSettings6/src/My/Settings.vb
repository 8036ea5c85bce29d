' The program's user settings (My.Settings), as Visual Basic's settings designer writes them: whether
' settings from an earlier version still need upgrading, the last profile used, the date of the
' version history last shown and the last directory login name.
Namespace My

    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        ''' <summary>
        ''' Synchronized wraps the one settings object so that reads and writes from several threads
        ''' are serialized. The Shared ReadOnly initializer creates it once, on first use of the
        ''' class.
        ''' </summary>
        Private Shared ReadOnly defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        ''' <summary>
        ''' Default is bracketed because it is a Visual Basic keyword. Every caller gets this one
        ''' instance, so a value set through it is seen by all.
        ''' </summary>
        Public Shared ReadOnly Property [Default] As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>
        ''' Until code sets it, this reads True from the designer default. The user-scoped attribute
        ''' makes it writable and kept per user.
        ''' </summary>
        <Global.System.Configuration.UserScopedSetting(),
         Global.System.Configuration.DefaultSettingValue("True")>
        Public Property UpgradeRequired As Boolean
            Get
                ' The indexer finds the value by the property's name, so the string must match
                ' exactly. A mismatch throws at run time, not at compile time.
                Return CType(Me("UpgradeRequired"), Boolean)
            End Get
            Set(value As Boolean)
                Me("UpgradeRequired") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(),
         Global.System.Configuration.DefaultSettingValue("")>
        Public Property LastProfile As String
            Get
                Return CType(Me("LastProfile"), String)
            End Get
            Set(value As String)
                Me("LastProfile") = value
            End Set
        End Property

        ''' <summary>
        ''' The default, midnight on 1 January 2000, is parsed from this string, so any real date
        ''' stored later compares greater than it.
        ''' </summary>
        <Global.System.Configuration.UserScopedSetting(),
         Global.System.Configuration.DefaultSettingValue("2000-01-01T00:00:00")>
        Public Property LastVersionInformationDateUtc As Date
            Get
                Return CType(Me("LastVersionInformationDateUtc"), Date)
            End Get
            Set(value As Date)
                Me("LastVersionInformationDateUtc") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(),
         Global.System.Configuration.DefaultSettingValue("")>
        Public Property LastLoginName As String
            Get
                Return CType(Me("LastLoginName"), String)
            End Get
            Set(value As String)
                Me("LastLoginName") = value
            End Set
        End Property

    End Class

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty

        ''' <summary>
        ''' My.Settings returns MySettings.Default, so both names reach the same synchronized
        ''' object.
        ''' </summary>
        <Global.System.ComponentModel.Design.HelpKeyword("My.Settings")>
        Friend ReadOnly Property Settings As Global.GaldeLio.MyriadServiceSettings6.My.MySettings
            Get
                Return Global.GaldeLio.MyriadServiceSettings6.My.MySettings.Default
            End Get
        End Property

    End Module

End Namespace
