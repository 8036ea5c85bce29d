' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the base of the
' application status that each program's Web API answers Application/GetStatus with, and that the
' monitor (part 007) reads back. Plain data.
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

    End Class

End Namespace
