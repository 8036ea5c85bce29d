' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (Myriad database client, not served
' by any registry): the plain types part 005's database, tasks and news pieces carry -- notification
' channels and subscriptions, media packets, future moves and clock assignment sets. Plain data.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadDatabaseCore6.Notifications

    ''' <summary>The class of a notification type (the type's thousands).</summary>
    Public Enum NotificationClassEnum
        General = 0
    End Enum

    ''' <summary>Where notifications are sent (e-mail, SMS, web hook ...); written and read as JSON with its type.</summary>
    Partial Public Class ChannelBase
        Public Property Reference As Integer
        Public Property Name As String = ""
        Public Property IsEnabled As Boolean

        ''' <summary>What one send to a channel gave.</summary>
        Partial Public Class SendSimpleNotificationResult
            Inherits BooleanResult
            Public Property ChannelReference As Integer
        End Class
    End Class

    ''' <summary>Who is told of a notification of a class.</summary>
    Partial Public Class Subscription
        Public Property NotificationClass As NotificationClassEnum
        Public Property NotificationReference As String = ""
        Public Property ChannelReference As Integer
        Public Property Destination As String = ""
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Packets

    ''' <summary>A media packet's details.</summary>
    Public Class MediaPacketInfo
        Public Property Reference As Integer
        Public Property PacketName As String = ""
        Public Property StationId As Integer
        Public Property MediaIds As New List(Of Integer)
    End Class

    ''' <summary>A media packet as a client lists it.</summary>
    Public Class MediaPacketViewModel
        Public Property Info As MediaPacketInfo
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.FutureMoves

    ''' <summary>A move of a media item planned for a later date.</summary>
    Public Class MediaItemFutureMove
        Public Property Reference As Integer
        Public Property MediaId As Integer
        Public Property MoveDateUtc As Date
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadMedia

        ''' <summary>A media item's planned moves.</summary>
        Public Class MediaItemFutureMoveInfoResult
            Inherits ObjectResult(Of List(Of FutureMoves.MediaItemFutureMove))

            Public Sub New()
            End Sub

            Public Sub New(result As List(Of FutureMoves.MediaItemFutureMove))
                MyBase.New(result)
            End Sub

            Public Sub New(ex As Exception)
                MyBase.New(ex)
            End Sub
        End Class

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>A set of clock assignments (which clock plays in which hour).</summary>
    Partial Public Class ClockAssignmentSet
        Public Property SetReference As Integer
        Public Property StationId As Integer
    End Class

End Namespace
