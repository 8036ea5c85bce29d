' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library, which no registry serves: the
' application callback interface and quick-play request that part 001 (the playout engine daemon)
' implements and builds. Plain data.
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6

    Public Enum QuickPlayMediaModeEnum
        Normal = 0
        Preview = 1
    End Enum

    ''' <summary>What an application offers the library's shared code (directory events, quick play).</summary>
    Public Interface IAppCallback
        Sub AddEventToDirectoryAsync(eventItem As GaldeLio.Directory6.EventItem)
        Function QuickPlayMediaItemAsync(sender As Object, params As QuickPlayParams, silentMode As Boolean) As Task(Of Integer)
    End Interface

    ''' <summary>A request to play or cue a media item straight away on a free player.</summary>
    Public Class QuickPlayParams

        Public Property Item As MyriadMediaEngineCore6.MediaItem
        Public Property MediaEngine As MediaEngine
        Public Property MyriadDatabase As MyriadDatabaseBase
        Public Property StationId As Integer?
        Public Property Mode As QuickPlayMediaModeEnum
        Public Property Source As MediaEngCoreShared.PlayMediaSourceEnum
        Public Property ItemTypes As PlayerOrderSettings.ItemTypesEnum

        Public Sub New(item As MyriadMediaEngineCore6.MediaItem, mode As QuickPlayMediaModeEnum, source As MediaEngCoreShared.PlayMediaSourceEnum, itemTypes As PlayerOrderSettings.ItemTypesEnum)
            Me.Item = item
            Me.Mode = mode
            Me.Source = source
            Me.ItemTypes = itemTypes
        End Sub

        Public Sub New(mediaEngine As MediaEngine, item As MyriadMediaEngineCore6.MediaItem, mode As QuickPlayMediaModeEnum, source As MediaEngCoreShared.PlayMediaSourceEnum, itemTypes As PlayerOrderSettings.ItemTypesEnum)
            Me.New(item, mode, source, itemTypes)
            Me.MediaEngine = mediaEngine
        End Sub

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.SmartInfo

    Partial Public Class SmartInfoEngine
        Public Property StationId As Integer
        Public Property FamilyStationId As Integer
    End Class

    ''' <summary>The SmartInfo engines a playout runs, one per station (made on first request).</summary>
    Partial Public Class SmartInfoEngines

        Public ReadOnly Property Engines As New Dictionary(Of Integer, SmartInfoEngine)

        Public Function GetEngine(stationId As Integer, familyStationId As Integer, silentMode As Boolean) As SmartInfoEngine
            SyncLock Engines
                Dim engine As SmartInfoEngine = Nothing
                If Not Engines.TryGetValue(stationId, engine) Then
                    engine = New SmartInfoEngine With {.StationId = stationId, .FamilyStationId = familyStationId}
                    Engines(stationId) = engine
                End If
                Return engine
            End SyncLock
        End Function

    End Class

End Namespace
