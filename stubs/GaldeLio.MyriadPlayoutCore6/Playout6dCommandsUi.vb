' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library, which no registry serves: the
' commands that part 001's keyboard shortcuts and command processor call on the automation engine
' and favourites, the split-master hub client's connect call, and favourites sets. Plain: the
' automation commands act on the engine's state; favourites hold no sets until one is written; no
' hub is reached.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports Prism.Commands

Namespace GaldeLio.MyriadPlayoutCore6

    Partial Public Class QnxtAudioEngine

        Public ReadOnly Property ToggleModeCommand As New DelegateCommand(Sub() QaeState.IsRunning = Not QaeState.IsRunning)
        Public ReadOnly Property ToggleCurrentItemChainTypeCommand As New DelegateCommand(Sub()
                                                                                          End Sub)
        Public ReadOnly Property PreCueCommand As New DelegateCommand(Sub()
                                                                      End Sub)
        Public ReadOnly Property GoCommand As New DelegateCommand(Of QaeGoReasonEnum)(Sub(reason) GoPressedAsync(reason))
        Public ReadOnly Property ToggleItemChainTypeCommand As New DelegateCommand(Of QaeBaseItem)(Sub(item)
                                                                                                  End Sub)

        ''' <summary>The items the engine has in its queue (none without a log being played).</summary>
        Public ReadOnly Property ActiveItems As New QaeItems

        ''' <summary>Takes the queue item at the index out; only an item that is there can be dumped.</summary>
        Public Function DumpItemAsync(itemIndex As Integer, dumpType As QaeBase.DumpTypeEnum, silentMode As Boolean) As Task(Of Boolean)
            If itemIndex < 0 OrElse itemIndex >= ActiveItems.ItemsCount Then Return Task.FromResult(False)
            ActiveItems.QaeItems.RemoveAt(itemIndex)
            Return Task.FromResult(True)
        End Function

        ''' <summary>The station's on-air control the engine acts under.</summary>
        Public Property OnAirControl As OnAirControl

        ''' <summary>Switches between automatic and standby.</summary>
        Public Function ToggleModeAsync() As Task(Of Boolean)
            If QaeState.Mode = DbCoreShared.QaeModeEnum.Auto Then
                ChangeToStandbyMode(GaldeLio.MyriadDatabaseCore6.IQae.ChangeModeReasonEnum.User, True)
                Return Task.FromResult(True)
            End If
            Return ChangeModeAsync(New GaldeLio.MyriadDatabaseCore6.IQae.ChangeModeParams With {.NewMode = DbCoreShared.QaeModeEnum.Auto, .Reason = GaldeLio.MyriadDatabaseCore6.IQae.ChangeModeReasonEnum.User})
        End Function

        ''' <summary>Sets a queue item's chain type on its log item (no log is written here).</summary>
        Public Function ChangeItemChainTypeAsync(item As QaeBaseItem, chainType As LogItemChainTypeEnum) As Task(Of Boolean)
            If item Is Nothing OrElse Not item.HasChainType Then Return Task.FromResult(False)
            item.ChainType = chainType
            Return Task.FromResult(True)
        End Function

        ''' <summary>Moves a queue item to the next chain type.</summary>
        Public Function ToggleItemChainTypeAsync(item As QaeBaseItem) As Task(Of Boolean)
            If item Is Nothing OrElse Not item.HasChainType Then Return Task.FromResult(False)
            Dim values = [Enum].GetValues(GetType(LogItemChainTypeEnum)).Cast(Of LogItemChainTypeEnum).Where(Function(v) v >= 0).Distinct.ToList
            item.ChainType = values((values.IndexOf(item.ChainType) + 1) Mod values.Count)
            Return Task.FromResult(True)
        End Function

        ''' <summary>Fades and closes the items that are ending; no players exist here.</summary>
        Public Sub FadeAllCompletingItems(fadeDuration As TimeSpan)
        End Sub

        Public Sub CloseAllCompletingItems()
        End Sub

        ''' <summary>Hands on-air control to another location; no other location is reached here.</summary>
        Public Function RequestSmartTransferToLocationAsync(destination As LocationInfo, silentMode As Boolean) As Task(Of Boolean)
            Return Task.FromResult(False)
        End Function

        ''' <summary>Makes sure enough of the queue's items are cued in players; no players exist here.</summary>
        Public Function CheckEnoughMediaItemsFullyCuedAsync(force As Boolean) As Task
            Return Task.CompletedTask
        End Function

    End Class

    ''' <summary>A favourites set: its items in order.</summary>
    Partial Public Class FavouritesSet
        Public Property Name As String = ""
        Public Property FavouritesList As New List(Of FavouriteItemViewModel)
    End Class

    Partial Public Class FavouritesModel

        Public Property CurrentSet As FavouritesSet

        ''' <summary>Fires the set's item at the index (1-based) without waiting.</summary>
        Public Sub FireFavouriteByIndex(index As Integer)
            FireFavouriteByIndexAsync(index)
        End Sub

        Public ReadOnly Property FireFavouriteByIndexCommand As New DelegateCommand(Of Integer)(Sub(index) FireFavouriteByIndexAsync(index))

        Private Function ItemAt(index As Integer) As MyriadMediaEngineCore6.MediaItem
            If CurrentSet Is Nothing OrElse index < 1 OrElse index > CurrentSet.FavouritesList.Count Then Return Nothing
            Return CurrentSet.FavouritesList(index - 1).MediaItem
        End Function

        ''' <summary>Plays the set's item at the index (1-based) on a free player; Nothing when there is none.</summary>
        Public Function FireFavouriteByIndexAsync(index As Integer) As Task(Of MediaPlayerBase)
            Dim item = ItemAt(index)
            If item Is Nothing Then Return Task.FromResult(Of MediaPlayerBase)(Nothing)
            Return PlayoutCoreShared.QuickPlayMediaItemAsync(New QuickPlayParams(MediaEngine, item, QuickPlayMediaModeEnum.Normal, MediaEngCoreShared.PlayMediaSourceEnum.User, PlayerOrderSettings.ItemTypesEnum.QuickPlay), True)
        End Function

        ''' <summary>Cues the set's item at the index (1-based) on a free player; Nothing when there is none.</summary>
        Public Async Function CueFavouriteByIndexAsync(index As Integer, silentMode As Boolean) As Task(Of MediaPlayerBase)
            Dim item = ItemAt(index)
            If item Is Nothing Then Return Nothing
            Dim engine = Await PlayoutCoreShared.QuickCueMediaItemAsync(New QuickPlayParams(MediaEngine, item, QuickPlayMediaModeEnum.Normal, MediaEngCoreShared.PlayMediaSourceEnum.User, PlayerOrderSettings.ItemTypesEnum.QuickPlay), silentMode)
            Return engine?.MediaPlayers.Players.Values.FirstOrDefault(Function(p) p.State.MediaItem Is item)
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Connections.SignalR

    Partial Public Class PlayoutManagerClient

        Public ReadOnly Property ApplicationType As Integer
        Public ReadOnly Property SoftwareType As LocationInfo.SoftwareTypeEnum

        Public Sub New()
        End Sub

        Public Sub New(applicationType As Integer, softwareType As LocationInfo.SoftwareTypeEnum)
            _ApplicationType = applicationType
            _SoftwareType = softwareType
        End Sub

        ''' <summary>Connects to the playout whose split external reference is given; no playout is reached from here.</summary>
        Public Function ConnectBySplitExternalReferenceAsync(serverAddress As String, externalReference As String, silentMode As Boolean) As Task(Of BooleanResult)
            Me.ServerAddress = serverAddress
            Return Task.FromResult(New BooleanResult(False, $"The playout at {serverAddress} cannot be reached from here."))
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6

    ''' <summary>The favourites sets there are: their titles and files.</summary>
    Public Class FavouritesSetList
    End Class

    Partial Public Class QaeItems
        Public ReadOnly Property QaeItems As New List(Of QaeBaseItem)
        Public ReadOnly Property ItemsCount As Integer
            Get
                Return QaeItems.Count
            End Get
        End Property
    End Class

    ''' <summary>A station's automation state, as QAE QueryStatus answers it (JSON).</summary>
    Public Class QaeStatusResult
        Public ReadOnly Property StationId As Integer
        Public Property Mode As DbCoreShared.QaeModeEnum
        Public Sub New(stationId As Integer)
            _StationId = stationId
        End Sub
    End Class

    ''' <summary>An item in the automation engine's queue.</summary>
    Public Class QaeBaseItem
        Public Property Reference As Integer
        Public Property Title As String = ""
        Public Property LogItem As LogItem
        Public Property ChainType As LogItemChainTypeEnum
        ''' <summary>Whether the item's chain type can be changed (log items can).</summary>
        Public ReadOnly Property HasChainType As Boolean
            Get
                Return LogItem IsNot Nothing
            End Get
        End Property
    End Class

    Partial Public Class QaeBase
        Public Enum DumpTypeEnum
            Dump = 0
            DumpAndClose = 1
        End Enum
    End Class

    Partial Public Class QnxtAudioEngine
        Public Enum TransferStatusEnum
            None = 0
            Requested = 1
            InProgress = 2
            Completed = 3
            Cancelled = 4
            Idle = 5
        End Enum
    End Class

End Namespace
