' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6.UI library (not served by any registry): the
' audio monitor tile. A plain WPF control that shows the monitor's caption while it runs; the
' level meters need audio capture, which is not here.
Imports System.Windows.Controls
Imports GaldeLio.AudioMonitorCore6

Namespace GaldeLio.MyriadPlayoutCore6.UI

    Partial Public Class AudioMonitorView
        Inherits UserControl

        Public Property AudioMonitor As AudioMonitorBase

        Public ReadOnly Property IsTileRunning As Boolean

        Public Sub StartTile()
            _IsTileRunning = AudioMonitor IsNot Nothing
            Content = If(_IsTileRunning, New TextBlock With {.Text = AudioMonitor.Settings?.DefaultCaption}, Nothing)
        End Sub

        ''' <summary>Stops the tile; <paramref name="clearDisplay"/> also empties it.</summary>
        Public Sub StopTile(clearDisplay As Boolean)
            _IsTileRunning = False
            If clearDisplay Then Content = Nothing
        End Sub

    End Class

End Namespace
