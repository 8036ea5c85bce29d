' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library, which no registry serves: the database
' settings' player volumes (the ducked volume part 001's PLAYERS SetDucked falls back to; nothing
' sets it here, so 0) and a quick play on a given player. Plain data.
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6

    Public Class PlayerVolumesSettings
        Public Property DuckedVolumePercent As Double
        Public Function GetDuckedVolumeAsPercent() As Double
            Return DuckedVolumePercent
        End Function
    End Class

    Partial Public Class QuickPlayParams
        ''' <summary>The player to play in (0: any free player).</summary>
        Public Property PlayerReference As Integer

        Public Sub New(mediaEngine As MediaEngine, item As MediaItem, mode As QuickPlayMediaModeEnum, source As MediaEngCoreShared.PlayMediaSourceEnum, playerReference As Integer, itemTypes As PlayerOrderSettings.ItemTypesEnum)
            Me.New(mediaEngine, item, mode, source, itemTypes)
            Me.PlayerReference = playerReference
        End Sub
    End Class

End Namespace
