' Stand-in for the maker's GaldeLio.Common6 library's WPF helpers (not served by any registry): the
' colour helper part 003 (the now-playing outputs daemon) calls. Plain work.
Namespace GaldeLio.Common6

    Partial Public Class HelperWpf
        ''' <summary>A colour held as an ARGB integer.</summary>
        Public Shared Function ToArgb(colour As Integer) As Integer
            Return colour
        End Function
    End Class


End Namespace
