' Stand-in for the WPF half of the maker's GaldeLio.Common6 library (not served by any registry):
' the wait cursor that part 009 shows while a font dialog loads.
Imports System.Windows.Input

Namespace GaldeLio.Common6

    ''' <summary>Shows the wait cursor until disposed (when a WPF application is running).</summary>
    Partial Public Class WaitCursor
        Implements IDisposable

        Private ReadOnly _previous As Cursor

        Public Sub New()
            If System.Windows.Application.Current IsNot Nothing Then
                _previous = Mouse.OverrideCursor
                Mouse.OverrideCursor = Cursors.Wait
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If System.Windows.Application.Current IsNot Nothing Then Mouse.OverrideCursor = _previous
        End Sub

    End Class

End Namespace
