' Stand-in for the maker's GaldeLio.Directory6 library (not served by any registry): the product
' name, multi-factor settings and event fields the remote edit server (part 005) reads and writes.
' Plain data (no multi-factor sign-in is switched on).
Namespace GaldeLio.Directory6

    Partial Public Class ProductInfo
        Public Property ProductName As String
    End Class

    Partial Public Class DirectorySettingsClass
        Public Property IsMFAEnabled As Boolean
        Public Property IsMFAEnabledLocalAuth As Boolean
        Public Property IsMFAEnabledRemoteAuth As Boolean
        Public Property IsMFARequiredRemoteAuth As Boolean
    End Class

    Partial Public Class EventItem
        Public Property ContactLoginName As String
        Public Property IsSystemEvent As Boolean
        Public Property Notes As String
    End Class

End Namespace
