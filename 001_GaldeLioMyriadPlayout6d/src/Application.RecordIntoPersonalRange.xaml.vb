' Finds the first free media id in the current user's personal range and starts recording into it,
' doing nothing when no database is open or no id comes back.
Imports GaldeLio.Common6
Imports GaldeLio.Encoder1.Core
Imports GaldeLio.HardCore
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.SmoothStream6

Imports DesktopAppShared

Partial Public Class Application
    Inherits System.Windows.Application
    Implements GaldeLio.MyriadDatabaseCore6.IAppCallback, System.ComponentModel.INotifyPropertyChanged


    Private Async Sub RecordIntoPersonalRangeAsync()
        If Not Me.MyriadDatabase Is Nothing Then
            Dim itemId As Integer = Me.MyriadDatabase.Media.FindFirstAvailablePersonalMediaId(Me._CurrentUser, False)
            ' Only ids above zero are used, so a zero or negative result ends the method without
            ' recording.
            If itemId > 0 Then

                ' The recording request gives System as its action source.
                Await DesktopAppShared.RecordMediaItemAsync(itemId, New DesktopAppShared.RecordMediaItemParams() With {.ActionSource = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System})

            End If
        End If
    End Sub

End Class
