' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the base of the
' application status that each program's Web API answers Application/GetStatus with, and that the
' monitor (part 007) reads back. Plain data; a channel's colours follow its playing mode, as the
' names of WPF brushes (this library holds no WPF types: the monitor's bindings turn a brush's name
' into the brush).
Namespace GaldeLio.Common6

    Partial Public Class ApplicationStatusBase

        Public Property FailMessage As String = ""

        Public Property ExceptionMessage As String = ""

        ''' <summary>One line per playout channel, shown by the monitor's connection tiles.</summary>
        Public Property ChannelStatusList As New List(Of ChannelStatus)

        Public Sub New()
        End Sub

        Public Sub New(ex As Exception)
            Me.New("", ex)
        End Sub

        Public Sub New(failMessage As String, ex As Exception)
            Me.FailMessage = If(failMessage, "")
            Me.ExceptionMessage = If(ex?.Message, "")
        End Sub

    End Class

    Partial Public Class ChannelStatus

        Public Property ChannelTitle As String
        Public Property PlayingMode As String
        Public Property PlaylistStatusMessage As String
        Public Property PlaylistStatusStringToolTip As String

        ''' <summary>The colour of the channel's playing mode: orange in standby, green in any other mode, grey with none.</summary>
        Public ReadOnly Property PlayingModeBackBrush As String
            Get
                If String.IsNullOrWhiteSpace(PlayingMode) Then Return "Gray"
                Return If(String.Equals(PlayingMode, "Standby", StringComparison.OrdinalIgnoreCase), "Orange", "Green")
            End Get
        End Property

        ''' <summary>The colour of text on the playing mode's colour.</summary>
        Public ReadOnly Property PlayingModeForeBrush As String
            Get
                Return "White"
            End Get
        End Property

    End Class

End Namespace
