' Stand-in for the maker's GaldeLio.Directory6 library (not served by any registry): the kind and
' action of a directory event the remote edit server (part 005) records at sign-in and sign-out.
' Plain data.
Namespace GaldeLio.Directory6

    Public Enum DirectoryEventTypeEnum
        SignIn
        WriteStationAttributesStored
    End Enum

    Public Enum DirectoryEventActionEnum
        Login
        Logout
    End Enum

    Partial Public Class EventItem
        Public Property EventType As DirectoryEventTypeEnum
        Public Property EventAction As DirectoryEventActionEnum

        Public Sub New(eventType As DirectoryEventTypeEnum, eventAction As DirectoryEventActionEnum)
            Me.EventType = eventType
            Me.EventAction = eventAction
        End Sub
    End Class

End Namespace
