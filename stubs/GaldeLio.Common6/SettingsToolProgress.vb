' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the progress
' list that part 006's first-run setup fills (one action after another, each with its progress and
' success), and the update-track check its update handler asks for. Plain data.
Namespace GaldeLio.Common6

    ''' <summary>One action of a progress list.</summary>
    Partial Public Class ProgressItem

        Public Enum SuccessEnum
            NotSet = 0
            Success = 1
            Failed = 2
        End Enum

        Public Property Caption As String = ""
        Public Property Progress As Double
        Public Property Success As SuccessEnum

    End Class

    Partial Public Class ProgressClass

        Public Property Caption As String = ""
        Public Property CanCancel As Boolean
        Public Property MultiLine As Boolean
        Public Property ShowSuccess As Boolean
        Public ReadOnly Property Actions As New List(Of ProgressItem)

        Public Sub New()
        End Sub

        Public Sub New(caption As String, canCancel As Boolean)
            Me.Caption = caption
            Me.CanCancel = canCancel
            CurrentActionCaption = caption
        End Sub

        ''' <summary>Starts the next action: it becomes the current one.</summary>
        Public Sub AddAction(caption As String)
            Actions.Add(New ProgressItem With {.Caption = caption})
            CurrentActionCaption = caption
            CurrentActionProgress = 0
        End Sub

        ''' <summary>The success of the current (last added) action.</summary>
        Public Property CurrentActionSuccess As ProgressItem.SuccessEnum
            Get
                Return If(Actions.LastOrDefault()?.Success, ProgressItem.SuccessEnum.NotSet)
            End Get
            Set(value As ProgressItem.SuccessEnum)
                If Actions.Count = 0 Then Actions.Add(New ProgressItem With {.Caption = CurrentActionCaption})
                Actions.Last().Success = value
            End Set
        End Property

    End Class

End Namespace

Namespace GaldeLio.Common6.Updates

    ''' <summary>Which release track of the update feed holds the running version.</summary>
    Partial Public Class NetSparkleHelper

        Public Enum CheckTrackResultEnum
            Unknown = 0
            Stable = 1
            Beta = 2
            Alpha = 3
        End Enum

        ''' <summary>No update feed is reachable here: the track is Unknown.</summary>
        Public Shared Function CheckForCurrentVersionTrackInAppCast(version As Version, updater As Object) As Task(Of CheckTrackResultEnum)
            Return Task.FromResult(CheckTrackResultEnum.Unknown)
        End Function

    End Class

End Namespace

Namespace GaldeLio.Common6.Updates

    Partial Public Class UpdatesSettings

        Public Property IncludeAlpha As Boolean
        Public Property IncludeBeta As Boolean

        ''' <summary>The appcast address of a product on the chosen release track (stable, beta or alpha).</summary>
        Public Function GetAppCastUrl(productId As String) As String
            Dim track As String = If(IncludeAlpha, "alpha", If(IncludeBeta, "beta", "stable"))
            Return $"appcast/{productId}/{track}.xml"
        End Function

    End Class

End Namespace
