' Stand-in for the maker's GaldeLio.MyriadCore6 library (not served by any registry): a Service Bus
' queue's name and the retry mark a queue handler sets, as the remote edit server (part 005) uses
' them. Plain data.
Namespace GaldeLio.MyriadCore6.ServiceMessaging

    Partial Public Class QueueStructure
        ''' <summary>The queue's name.</summary>
        Public Function GetQueueString() As String
            Return Queue.ToString
        End Function
    End Class

    Partial Public Class NewQueueMessageEventArgs
        Public Enum RetryNeededEnum
            None
            ShouldRemoveAndUseInsteadQueueMessage
        End Enum

        ''' <summary>Set by a handler that wants the message handed back for later.</summary>
        Public Property MarkMessageForRetry As RetryNeededEnum
    End Class

End Namespace
