' The daemon's own in-process notifications (namespace MyriadEventNotifications, which the
' Application pieces import; its file is not in the repository): a notifier that hands each
' notification to the subscribers attached to it.
Namespace MyriadEventNotifications

    ''' <summary>A notification and the message it carries.</summary>
    Public Class EventNotificationStructure

        Public Enum SourceEnum
            Unknown = 0
            RecordingSaved = 1
        End Enum

        Public ReadOnly Property Source As SourceEnum
        Public ReadOnly Property Message As Object

        Public Sub New(source As SourceEnum, message As Object)
            _Source = source
            _Message = message
        End Sub

    End Class

    ''' <summary>The message sent once a recording has been saved to the media library.</summary>
    Public Class RecordingSavedNotificationMessage

        Public ReadOnly Property MediaId As Integer

        Public Sub New(mediaId As Integer)
            _MediaId = mediaId
        End Sub

    End Class

    ''' <summary>Sends notifications to every attached subscriber.</summary>
    Public Class EventNotifier

        Private ReadOnly _Subscribers As New List(Of EventSubscriber)

        Friend Sub Attach(subscriber As EventSubscriber)
            SyncLock _Subscribers
                If Not _Subscribers.Contains(subscriber) Then _Subscribers.Add(subscriber)
            End SyncLock
        End Sub

        Public Sub SendNotification(notification As EventNotificationStructure)
            Dim targets As EventSubscriber()
            SyncLock _Subscribers
                targets = _Subscribers.ToArray
            End SyncLock
            For Each s In targets
                s.Receive(notification)
            Next
        End Sub

        ''' <summary>Detaches every subscriber; nothing is sent afterwards.</summary>
        Public Sub Shutdown()
            SyncLock _Subscribers
                _Subscribers.Clear()
            End SyncLock
        End Sub

    End Class

    ''' <summary>Receives the notifications of the notifiers it subscribes to.</summary>
    Public Class EventSubscriber

        Public Event NotificationReceived(sender As EventSubscriber, notification As EventNotificationStructure)

        ''' <summary>Attaches to a notifier; a missing notifier is ignored.</summary>
        Public Sub Subscribe(notifier As EventNotifier)
            notifier?.Attach(Me)
        End Sub

        Friend Sub Receive(notification As EventNotificationStructure)
            RaiseEvent NotificationReceived(Me, notification)
        End Sub

    End Class

End Namespace
