' Stand-in for Xceed's Extended WPF Toolkit, which no registry serves here (see README): the place
' a program hands its toolkit licence key. The key is only kept; nothing is unlocked by it.
Namespace Xceed.Wpf.Toolkit

    Public NotInheritable Class Licenser

        Public Shared Property LicenseKey As String

    End Class

End Namespace
