' Stand-in for the WPF half of the maker's GaldeLio.Common6 library (not served by any registry):
' the colour conversion and top-most message box that part 009 (the news library) uses.
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Media

Namespace GaldeLio.Common6

    Partial Public Class HelperWpf

        ''' <summary>The colour as one ARGB integer (alpha in the top byte), as System.Drawing keeps it.</summary>
        Public Shared Function ToArgb(color As Color) As Integer
            Return (CInt(color.A) << 24) Or (CInt(color.R) << 16) Or (CInt(color.G) << 8) Or CInt(color.B)
        End Function

        ''' <summary>A message box over every window (here: the plain WPF message box).</summary>
        Public NotInheritable Class TopMostMessageBox
            Public Shared Function Show(text As String, caption As String, buttons As MessageBoxButton, image As MessageBoxImage) As MessageBoxResult
                Return MessageBox.Show(text, caption, buttons, image)
            End Function
        End Class

    End Class

    Public Module ColorExtensions

        <Extension>
        Public Function ToArgb(color As Color) As Integer
            Return HelperWpf.ToArgb(color)
        End Function

    End Module

End Namespace
