' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' Service Bus control queues the remote edit server (part 005) opens, and the SQL notification's
' delayed start. No service bus or Service Broker is reached: opening succeeds and nothing arrives.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadDatabaseCore6.AzureMethods

    Partial Public Class AzureMessagingProvider

        Public Enum QueueTypeEnum
            Control
            Monitor
        End Enum

        Public Function OpenControlConnection(queueType As QueueTypeEnum) As Task(Of BooleanResult)
            Return Task.FromResult(New BooleanResult(True))
        End Function

        Public Function OpenControlTopicIfAvailableAsync(queueType As QueueTypeEnum) As Task(Of BooleanResult)
            Return Task.FromResult(New BooleanResult(True))
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class SqlNotification
        ''' <summary>No Service Broker runs here, so starting later changes nothing: it never fires.</summary>
        Public Sub StartNotificationDelayed(delayMilliseconds As Integer)
        End Sub
    End Class

End Namespace
