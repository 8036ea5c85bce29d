' The My.Settings module that Visual Basic's settings designer writes beside MySettings.Designer.vb
' (that file holds only the MySettings class): My.Settings is MySettings.Default.
Namespace My

    <Global.Microsoft.VisualBasic.HideModuleName(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.GaldeLio.MyriadPlayout6d.My.MySettings
            Get
                Return Global.GaldeLio.MyriadPlayout6d.My.MySettings.Default
            End Get
        End Property

    End Module

End Namespace
