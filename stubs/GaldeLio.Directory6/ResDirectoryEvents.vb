' Stand-in for the maker's GaldeLio.Directory6 library (not served by any registry): the kind and
' action of a directory event the remote edit server (part 005) records at sign-in and sign-out: the
' event's application area and event, kept where the directory's readers look for them. Plain data.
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
        ''' <summary>An event of the application area (the kind) and its event there (the action).</summary>
        Public Sub New(eventType As DirectoryEventTypeEnum, eventAction As DirectoryEventActionEnum)
            ApplicationAreaId = eventType
            EventId = eventAction
        End Sub
    End Class

End Namespace
