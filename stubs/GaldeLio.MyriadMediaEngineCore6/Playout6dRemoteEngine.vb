' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library, which no registry serves: the
' client side of a remote media engine as part 001's gRPC callback host feeds it, the media item
' and settings members it reads, and the Multimedia6 audio helpers it calls. No remote engine is
' here: the client keeps what it is told, and no extro is searched for in a file (the level scans and
' copies, with NAudio.Core, are in Res005CoreMedia.vb).
Imports System.IO

Namespace GaldeLio.MyriadMediaEngineCore6

    Partial Public Class MediaItem

        Public Enum ItemStatusEnum
            None = 0
            InProgress = 1
        End Enum

        Public Shared ReadOnly Property DefaultBackColor As Integer = 0

        Public Property ItemStatus As ItemStatusEnum
        Public Property Levels As MediaLevels
        Public Property RelatedMediaItems As New MyriadDatabaseCore6.MediaItems
        Public Property SelectedRelatedMediaItemIndex As Integer
        Public Property UseCustomColors As Boolean

        Public ReadOnly Property HasLength As Boolean
            Get
                Return MediaLength IsNot Nothing AndAlso MediaLength.Length > TimeSpan.Zero
            End Get
        End Property

        ''' <summary>A rotator takes its timing from the related item that plays next; no related items are read here.</summary>
        Public Sub UpdateTimingFromRelated()
        End Sub

    End Class

    ''' <summary>An item's level settings.</summary>
    Public Class MediaLevels
        Public Property CustomGaindB As Single?
    End Class

    Partial Public Class MediaLength
        Public Property [End] As TimeSpan
    End Class

    Partial Public Class MediaEngCoreShared

        Public Enum GetGrpcOptionsEnum
            None = 0
        End Enum

        ''' <summary>The channel options a gRPC server or client of the engine uses: larger message sizes.</summary>
        Public Shared Function GetGrpcOptions(options As GetGrpcOptionsEnum) As List(Of Grpc.Core.ChannelOption)
            Return New List(Of Grpc.Core.ChannelOption) From {
                New Grpc.Core.ChannelOption(Grpc.Core.ChannelOptions.MaxReceiveMessageLength, 64 * 1024 * 1024),
                New Grpc.Core.ChannelOption(Grpc.Core.ChannelOptions.MaxSendMessageLength, 64 * 1024 * 1024)}
        End Function

    End Class

    Partial Public Class MediaEngineSettings

        Public Class SmoothStreamSettings
            Public Property SSDebugMode As Integer
        End Class

        Public Property SmoothStream As New SmoothStreamSettings

    End Class

    Partial Public Class MediaPlayerState
        ''' <summary>A list player's item changed (action 8449).</summary>
        Public Class PlayerListItemChangedEventArgs
            Inherits PlayerEventArgs
            Public Property ListIndex As Integer
        End Class
    End Class

End Namespace

Namespace GaldeLio.MyriadMediaEngineCore6.Connections

    ''' <summary>A player of a remote media engine, updated by what the engine calls back.</summary>
    Public Class MediaPlayerRemote
        Inherits MediaPlayerBase

        Public Event ActionEvent(sender As MediaPlayerRemote, e As MediaPlayerState.PlayerEventArgs)
        Public Property DefaultVolume As Single
        Public Property LastPosition As GaldeLio.SmoothStream6.AudioPlayer.PositionNotifyEventArgs
        Public Property LastLevels As PositionLevelChangedEventArgs

        Public Sub MediaItemChanged(item As MediaItem)
            State.MediaItem = item
        End Sub

        Public Sub ItemCued(e As ItemCuedEventArgs)
            If State.HasContent Then State.Status = MediaPlayerState.StatusEnum.Cued
        End Sub

        ''' <summary>A preview action is handled by no one here.</summary>
        Public Function PreviewAction(e As MediaPlayerState.PlayerEventArgs) As Boolean
            Return False
        End Function

        Public Sub Action(e As MediaPlayerState.PlayerEventArgs)
            RaiseEvent ActionEvent(Me, e)
        End Sub

        Public Sub CurrentVolumeChanged(volume As Single)
            CurrentVolume = volume
        End Sub

        Public Sub DefaultVolumeChanged(volume As Single)
            DefaultVolume = volume
        End Sub

        Public Sub PositionLevelsChanged(levels As PositionLevelChangedEventArgs)
            LastLevels = levels
        End Sub

        Public Sub PositionNotification(position As GaldeLio.SmoothStream6.AudioPlayer.PositionNotifyEventArgs)
            LastPosition = position
            If position IsNot Nothing Then State.PlayedTimeActual = position.Position
        End Sub

    End Class

    ''' <summary>The remote engine's players by player reference.</summary>
    Public Class MediaPlayersRemote
        Public ReadOnly Property Players As New Dictionary(Of Integer, MediaPlayerRemote)
    End Class

    ''' <summary>A playout's client of a remote media engine: what the engine's callbacks tell it.</summary>
    Public Class MediaEngineRemoteClient

        Public Event MediaPlayersConfigurationUpdatedEvent As EventHandler
        Public Event ServerTerminatingEvent As EventHandler
        Public Event SettingsChangedEvent(sender As MediaEngineRemoteClient, settings As MediaEngineSettings)
        Public Event PlayLogsRequested As EventHandler

        Public ReadOnly Property RemoteMediaPlayers As New MediaPlayersRemote
        Public Property FallbackMediaListIsRunning As Boolean

        ''' <summary>The now-playing items (JSON) last sent to the remote engine.</summary>
        Public Property LastNowPlayingJson As String

        Public Function SetNowPlayingAsync(nowPlayingJson As String) As Task
            LastNowPlayingJson = nowPlayingJson
            Return Task.CompletedTask
        End Function

        Public Sub StopAndClearFallbackList()
            FallbackMediaListIsRunning = False
        End Sub

        ''' <summary>Asks the engine for its new play logs; without a connection to it there are none to fetch.</summary>
        Public Function RetrievePlayLogsAsync() As Task
            RaiseEvent PlayLogsRequested(Me, EventArgs.Empty)
            Return Task.CompletedTask
        End Function

        Public Sub TriggerServerTerminatingEvent()
            RaiseEvent ServerTerminatingEvent(Me, EventArgs.Empty)
        End Sub

        Public Sub TriggerSettingsChangedEvent(settings As MediaEngineSettings)
            RaiseEvent SettingsChangedEvent(Me, settings)
        End Sub

        Public Sub TriggerMediaPlayersConfigurationUpdated()
            RaiseEvent MediaPlayersConfigurationUpdatedEvent(Me, EventArgs.Empty)
        End Sub

    End Class

End Namespace

Namespace GaldeLio.Multimedia6

    Public Enum CopyResultEnum
        Success = 0
        AudioIsNotValid = 1
        Failed = 2
        CompletedWithCancellation
        OK = Success
    End Enum

    ''' <summary>Where an audio file's peak (waveform) file lives: beside it, with the extension .pk.</summary>
    Public NotInheritable Class PeakFile
        Public Shared Function GetPeakFilename(audioFileName As String) As String
            If String.IsNullOrEmpty(audioFileName) Then Return ""
            Return Path.ChangeExtension(audioFileName, ".pk")
        End Function
    End Class

    ''' <summary>Audio file copies with NAudio.Core (Res005CoreMedia.vb); no extro is searched for, so that search reads no file as valid audio.</summary>
    Public Class CopyAudioFileNAudio
        Implements IDisposable

        Public Function AutoFindExtroBydB(fileName As String, endPosition As TimeSpan, thresholddB As Single, customGaindB As Single?, ByRef extroStart As TimeSpan) As CopyResultEnum
            extroStart = TimeSpan.Zero
            Return CopyResultEnum.AudioIsNotValid
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace

Namespace GaldeLio.MyriadMediaEngineCore6

    Partial Public Class MediaItem

        Public Sub New()
        End Sub

        Public Sub New(mediaId As Integer, itemTitle As String, length As TimeSpan)
            Me.MediaId = mediaId
            Me.ItemTitle = If(itemTitle, "")
            Me.MediaLength.Length = length
        End Sub

        ''' <summary>Adds an artist to the item.</summary>
        Public Sub AddArtist(artistId As Integer, artistName As String)
            Artists.Add(New ArtistInfo With {.ArtistId = artistId, .ArtistName = If(artistName, "")})
        End Sub

    End Class

    Partial Public Class MediaDeviceBase
        Public Enum StatusBaseEnum
            Any = 0
            Available = 1
            AvailableForRecord = 2
        End Enum

        ''' <summary>The content a device records or plays (radio tracks, podcasts ...).</summary>
        Public Property DeviceContentType As MyriadCore6.MediaContentTypesEnum
    End Class

    Partial Public Class MediaRecorders

        Public ReadOnly Property NumberDevices As Integer
            Get
                Return Devices.Count
            End Get
        End Property

        Private Function Matches(r As MediaRecorderAudio, status As MediaDeviceBase.StatusBaseEnum) As Boolean
            Return status = MediaDeviceBase.StatusBaseEnum.Any OrElse r.Status = MediaRecorderAudio.StatusEnum.Idle
        End Function

        Public Function GetAvailableDeviceCount(status As MediaDeviceBase.StatusBaseEnum) As Integer
            Return Devices.Values.OfType(Of MediaRecorderAudio).Count(Function(r) Matches(r, status))
        End Function

        ''' <summary>The index of the recorder recording the item; 0 when none is.</summary>
        Public Function GetDeviceIndexByMediaId(mediaId As Integer, stationId As Integer, status As MediaDeviceBase.StatusBaseEnum) As Integer
            Return Devices.Where(Function(d) TryCast(d.Value, MediaRecorderAudio)?.MediaId = mediaId).Select(Function(d) d.Key).FirstOrDefault
        End Function

        ''' <summary>The index of the first idle recorder; 0 when none is.</summary>
        Public Function GetAvailableDeviceIndex(contentType As MyriadCore6.MediaContentTypesEnum) As Integer
            Return Devices.Where(Function(d) TryCast(d.Value, MediaRecorderAudio)?.Status = MediaRecorderAudio.StatusEnum.Idle).Select(Function(d) d.Key).FirstOrDefault
        End Function

        ''' <summary>The first idle audio recorder for the content; Nothing when none is (no recorders exist here).</summary>
        Public Function GetAvailableDevice(contentType As MyriadCore6.MediaContentTypesEnum) As MediaDeviceBase
            Return Devices.Values.OfType(Of MediaRecorderAudio).FirstOrDefault(Function(r) r.Status = MediaRecorderAudio.StatusEnum.Idle)
        End Function
    End Class

    Partial Public Class MediaRecorderAudio
        ''' <summary>Starts recording the item into the file; the native recorder is not here, so nothing is recorded.</summary>
        Public Function RecordItem(item As MediaItem, fileParams As GaldeLio.SmoothStream6.AudioRecorderBase.RecordFileParams, source As RecorderEventArgs.ActionSourceEnum) As Boolean
            Return False
        End Function
    End Class

    Partial Public Class MediaEngineSettings
        Public Class NewMediaSettings
            Public Property RecordMediaLocally As Boolean
        End Class
        Public Property NewMedia As New NewMediaSettings
    End Class

End Namespace

Namespace GaldeLio.Multimedia6

    Partial Public Class AudioFormat
        Public Function GetCopy() As AudioFormat
            Return DirectCast(MemberwiseClone(), AudioFormat)
        End Function
    End Class

End Namespace
