' Stand-in for the maker's GaldeLio.Directory6 library (directory and security database client, not
' served by any registry): the directory's plain types that part 005's directory pieces send and
' receive -- permissions, user security tokens, filtered contacts, stream URLs,
' modified-since answers and the directory settings. Plain data.
Imports GaldeLio.Common6

Namespace GaldeLio.Directory6

    ''' <summary>A contact found by a filtered search.</summary>
    Public Class FilteredContact
        Public Property Reference As Integer
        Public Property GUID As Guid
        Public Property Name As String = ""
        Public Property LoginName As String = ""
        Public Property AllowLogin As Boolean
        Public Property IsDeleted As Boolean
    End Class

    ''' <summary>What a filtered contact search asks for.</summary>
    Public Class FilterContactsParams
        Public Property SearchText As String = ""
        Public Property OnlyShowUsers As Boolean
        Public Property IncludeDeleted As Boolean
    End Class

    ''' <summary>An application permission the directory knows of.</summary>
    Public Class ApplicationPermissionInfo
        Public Property ApplicationAreaId As Integer
        Public Property PermissionName As String = ""
        Public Property Description As String = ""
    End Class

    ''' <summary>Permission names and their values.</summary>
    Partial Public Class PermissionsList
    End Class

    ''' <summary>Who a security token was issued to and by, and whether it was revoked.</summary>
    Partial Public Class UserSecurityToken
        Public Property UserGuid As Guid
        Public Property Description As String = ""
        Public Property IssuedByLoginName As String = ""
        Public Property IssuedUtc As Date
        Public Property IsRevoked As Boolean
        Public Property RevokedByLoginName As String = ""
    End Class

    Public Class IssueUserSecurityTokenParams
        Public Property UserGuid As Guid
        Public Property Description As String = ""
        Public Property IssuedByLoginName As String = ""
        Public Property ExpiresUtc As Date?
    End Class

    Public Class DeleteTokenParams
        Public Property Token As String = ""
        Public Property DeletedByLoginName As String = ""
    End Class

    Public Class RevokeTokenParams
        Public Property Token As String = ""
        Public Property RevokedByLoginName As String = ""
    End Class

    ''' <summary>A contact with a stream URL.</summary>
    Public Class ContactUrlStreamInfo
        Public Property ContactReference As Integer
        Public Property Name As String = ""
        Public Property StreamUrl As String = ""
    End Class

    Public Enum DirectoryElementTypeEnum
        Contacts
        SecurityGroups
        ContactCategories
    End Enum

    ''' <summary>An element of the directory changed since a date.</summary>
    Public Class DirectoryElementModifiedSinceResult
        Public Property Reference As Integer
        Public Property LastModifiedUtc As Date
        Public Property IsDeleted As Boolean
    End Class

    ''' <summary>The directory's settings as the remote edit server reads and writes them.</summary>
    Public Class DirectorySettings
        Inherits DirectorySettingsClass
    End Class

    Partial Public Class DirectoryDatabase

        Public Class WriteParams
            Public Property SilentMode As Boolean
        End Class

        Public Class TombstoneParams
            Public Property SilentMode As Boolean
        End Class

    End Class

End Namespace
