' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library (not served by any registry): a
' remote media engine's player as a playout manager client holds it. Once the client has connected
' (its hub given), each action is sent to the playout program's hub by the name of the hub's member,
' with the player's reference first, and answers what the playout answers; without a hub the player
' acts as before.
Imports GaldeLio.Common6
Imports Microsoft.AspNet.SignalR.Client

Namespace GaldeLio.MyriadMediaEngineCore6.Connections

    Partial Public Class MediaPlayerRemote

        ''' <summary>The playout hub the player's actions go to (set by the client that made the player).</summary>
        Public Property Hub As IHubProxy
        Public Property DuckedVolumeScaleFactor As Double
        Public Property PlayerIsDucked As Boolean

        Private Async Function InvokeAsync(Of T)(method As String, ParamArray args As Object()) As Task(Of T)
            If Hub Is Nothing Then Return Nothing
            Dim all As New List(Of Object) From {Reference}
            all.AddRange(args)
            Return Await Hub.Invoke(Of T)(method, all.ToArray())
        End Function

        Private Async Function SendAsync(method As String, ParamArray args As Object()) As Task(Of Boolean)
            Dim answer = Await InvokeAsync(Of BooleanResult)(method, args)
            Return answer IsNot Nothing AndAlso answer.Success
        End Function

        Public Shadows Function PlayAsync(source As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Boolean)
            If Hub Is Nothing Then Return MyBase.PlayAsync(source)
            Return SendAsync("PlayAsync", source)
        End Function

        Public Shadows Function PauseAsync(source As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Boolean)
            If Hub Is Nothing Then Return MyBase.PauseAsync(source)
            Return SendAsync("PauseAsync", source)
        End Function

        Public Function ListClearItemsAsync() As Task(Of Boolean)
            Return SendAsync("ListClearItemsAsync")
        End Function

        Public Function PlayNextListItemAsync(fadeOutPreviousDuration As TimeSpan) As Task(Of Boolean)
            Return SendAsync("PlayNextListItemAsync", fadeOutPreviousDuration)
        End Function

        Public Function SeekActualPositionAsync(position As TimeSpan, source As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Boolean)
            Return SendAsync("SeekActualPositionAsync", position, source)
        End Function

        Public Function SeekActualPercentAsync(percentage As Double, source As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Boolean)
            Return SendAsync("SeekActualPercentAsync", percentage, source)
        End Function

        Public Function SeekPercentAsync(percentage As Double, source As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Boolean)
            Return SendAsync("SeekPercentAsync", percentage, source)
        End Function

        Public Shadows Function MuteOutputAsync(fadeDuration As TimeSpan) As Task(Of Boolean)
            Return SendAsync("MuteAsync", fadeDuration)
        End Function

        Public Function UnMuteOutputAsync(fadeDuration As TimeSpan) As Task(Of Boolean)
            Return SendAsync("UnMuteAsync", fadeDuration)
        End Function

        Public Async Function GetVolumeChangeReferencesAsync() As Task(Of List(Of Integer))
            Return (Await InvokeAsync(Of ObjectResult(Of List(Of Integer)))("GetVolumeChangeReferencesAsync"))?.Result
        End Function

        Public Shadows Async Function CompleteActiveLoopAsync(jumpToLoopEnd As Boolean) As Task(Of Boolean)
            If Hub Is Nothing Then
                Await MyBase.CompleteActiveLoopAsync(jumpToLoopEnd)
                Return True
            End If
            Return Await SendAsync("CompleteActiveLoopAsync", jumpToLoopEnd)
        End Function

        Public Function RemovePositionNotificationAsync(notifyReference As Long, userData As Long) As Task(Of Boolean)
            Return SendAsync("RemovePositionNotificationAsync", notifyReference, userData)
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadMediaEngineCore6.Connections

    Partial Public Class MediaPlayersRemote
        Public ReadOnly Property NumberPlayers As Integer
            Get
                Return Players.Count
            End Get
        End Property
    End Class

End Namespace
