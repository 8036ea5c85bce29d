' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (Myriad database client, not served
' by any registry): the notification channels and subscriptions part 005's database pieces read,
' write and send through. They are kept in memory; no mail or push service can be reached here, so a
' send fails for each destination.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadDatabaseCore6.Notifications

    Public Enum ChannelTypeEnum
        Email
        Pushover
    End Enum

    Partial Public Class ChannelBase

        Public Overridable ReadOnly Property ChannelType As ChannelTypeEnum

        ''' <summary>Sends the notification to each destination; the channel's service cannot be reached here, so each fails.</summary>
        Public Overridable Function SendSimpleNotificationAsync(params As NotificationParams, destinations As List(Of String)) As Task(Of SendSimpleNotificationResult)
            Dim result As New SendSimpleNotificationResult With {.ChannelReference = Reference, .ErrorMessage = $"The {ChannelType} service cannot be reached"}
            If destinations IsNot Nothing Then result.FailedToSend.AddRange(destinations)
            Return Task.FromResult(result)
        End Function

        Partial Public Class SendSimpleNotificationResult
            Public Property SuccessfullySent As New List(Of String)
            Public Property FailedToSend As New List(Of String)
        End Class

    End Class

    Public Class EmailChannel
        Inherits ChannelBase
        Public Overrides ReadOnly Property ChannelType As ChannelTypeEnum = ChannelTypeEnum.Email
        Public Property SenderAddress As String = ""
    End Class

    Public Class PushoverChannel
        Inherits ChannelBase
        Public Overrides ReadOnly Property ChannelType As ChannelTypeEnum = ChannelTypeEnum.Pushover
        Public Property ApplicationToken As String = ""
    End Class

    Partial Public Class Subscription
        Public Property NotificationType As NotificationTypeEnum

        ''' <summary>The class a notification type belongs to (its thousands).</summary>
        Public Shared Function GetNotificationClassForType(notificationType As NotificationTypeEnum) As NotificationClassEnum
            Return CType(CInt(notificationType) \ 1000, NotificationClassEnum)
        End Function
    End Class

    ''' <summary>The channels and subscriptions written to a database, kept in memory.</summary>
    Public Class NotificationStorage

        Private ReadOnly _Channels As New List(Of ChannelBase)
        Private ReadOnly _Subscriptions As New List(Of Subscription)

        Public Function ReadChannelsAsync(isEnabled As Boolean?, silentMode As Boolean) As Task(Of List(Of ChannelBase))
            SyncLock _Channels
                Return Task.FromResult(_Channels.Where(Function(c) Not isEnabled.HasValue OrElse c.IsEnabled = isEnabled.Value).ToList())
            End SyncLock
        End Function

        Public Function WriteChannelsAsync(items As List(Of ChannelBase), replaceAllExisting As Boolean, silentMode As Boolean) As Task(Of Boolean)
            If items Is Nothing Then Return Task.FromResult(False)
            SyncLock _Channels
                If replaceAllExisting Then _Channels.Clear()
                For Each item In items
                    If item.Reference <= 0 Then item.Reference = If(_Channels.Any, _Channels.Max(Function(c) c.Reference), 0) + 1
                    _Channels.RemoveAll(Function(c) c.Reference = item.Reference)
                    _Channels.Add(item)
                Next
            End SyncLock
            Return Task.FromResult(True)
        End Function

        Public Function ReadSubscriptionsAsync(notificationClass As NotificationClassEnum?, notificationReference As String) As Task(Of ObjectResult(Of List(Of Subscription)))
            SyncLock _Subscriptions
                Return Task.FromResult(New ObjectResult(Of List(Of Subscription))(_Subscriptions.Where(Function(s) (Not notificationClass.HasValue OrElse s.NotificationClass = notificationClass.Value) AndAlso
                                                                                                         (String.IsNullOrEmpty(notificationReference) OrElse s.NotificationReference = notificationReference)).ToList()))
            End SyncLock
        End Function

        ''' <summary>Replaces the subscriptions of the class with the items.</summary>
        Public Function WriteSubscriptionsAsync(notificationClass As NotificationClassEnum, items As List(Of Subscription), silentMode As Boolean) As Task(Of Boolean)
            If items Is Nothing Then Return Task.FromResult(False)
            SyncLock _Subscriptions
                _Subscriptions.RemoveAll(Function(s) s.NotificationClass = notificationClass)
                For Each item In items
                    item.NotificationClass = notificationClass
                    _Subscriptions.Add(item)
                Next
            End SyncLock
            Return Task.FromResult(True)
        End Function

    End Class

    Partial Public Class NotificationManager

        Public ReadOnly Property Storage As New NotificationStorage

        ''' <summary>Sends the notification through each enabled channel subscribed to its type (each send fails here: no service can be reached).</summary>
        Public Async Function SendNotificationAsync(notificationType As NotificationTypeEnum, notificationReference As String, params As NotificationParams) As Task(Of ObjectResult(Of List(Of ChannelBase.SendSimpleNotificationResult)))
            Sent.Enqueue(params)
            Dim subscriptions = (Await Storage.ReadSubscriptionsAsync(Nothing, notificationReference)).Result.Where(Function(s) s.NotificationType = notificationType).ToList()
            Dim results As New List(Of ChannelBase.SendSimpleNotificationResult)
            For Each channel In Await Storage.ReadChannelsAsync(True, True)
                Dim destinations = subscriptions.Where(Function(s) s.ChannelReference = channel.Reference).Select(Function(s) s.Destination).ToList()
                If destinations.Count > 0 Then results.Add(Await channel.SendSimpleNotificationAsync(params, destinations))
            Next
            Return New ObjectResult(Of List(Of ChannelBase.SendSimpleNotificationResult))(results)
        End Function

    End Class

End Namespace
