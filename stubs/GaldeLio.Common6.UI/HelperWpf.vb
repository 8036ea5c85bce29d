' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): WPF culture
' helpers, doing their plain work for real.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Markup

Namespace GaldeLio.Common6

    Partial Public Class HelperWpf

        ''' <summary>Bound values in the element format with the current culture rather than WPF's en-US.</summary>
        Public Shared Sub SetFrameworkElementCulture(element As FrameworkElement)
            element.Language = XmlLanguage.GetLanguage(CultureInfo.CurrentCulture.IetfLanguageTag)
        End Sub

    End Class

End Namespace
