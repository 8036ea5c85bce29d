' Stand-in for the maker's GaldeLio.Directory6.UI library (directory login and password windows),
' which no registry serves: what part 006 (the settings program) shows. The login needs a person at
' a directory server, which is not here: it answers as a cancelled login does (False).
Imports System.Windows
Imports System.Windows.Controls

Namespace GaldeLio.Directory6.UI

    Partial Public Class DirectoryUIShared

        Public Shared Property DebugConfig As GaldeLio.Common6.DebugConfig

        Public Shared Sub SetDebugMode(config As GaldeLio.Common6.DebugConfig)
            DebugConfig = config
        End Sub

    End Class

    Partial Public Class DirectoryUIMethods

        ''' <summary>Asks for a directory login; False when none was made (always, here).</summary>
        Public Shared Function LoginAsync(directory As DirectoryDatabase, owner As Window, silentMode As Boolean, lastLoginName As String, allowAutoLogin As Boolean) As Task(Of Boolean)
            Return Task.FromResult(False)
        End Function

    End Class

    ''' <summary>Asks for a new password (twice).</summary>
    Public Class EditPasswordWindow
        Inherits Window

        Public Property AllowBlankPasswords As Boolean
        Public Property PromptCaption As String = ""
        Public ReadOnly Property NewPasswordBox As New PasswordBox

        Public Sub New()
            Content = NewPasswordBox
        End Sub

    End Class

End Namespace
