' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' Service Bus message that tells news programs what changed, the settings-change reference, and
' the media search fields the remote edit server (part 005) sets. Plain data.
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.ServiceMessaging

Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>Tells news programs that news settings, sources or stories changed.</summary>
    Public Class NewsMessage
        Inherits ServiceMessageBase

        Public Enum SettingsTypeEnum
            Some
            NewsSource
            SourceAdded
            PollingStartSource
            PollingStopSource
            HasNewStory
            NewsDatabaseConfiguration
        End Enum

        Public Property SettingsType As SettingsTypeEnum
        Public Property SourceReference As Integer
        Public Property SourceReferenceString As String
    End Class

    Partial Public Class SearchMediaParams
        Public Property AdditionalInfo As MediaItemAdditionalInfoEnum
        ''' <summary>The most items to return (0: the database's own limit).</summary>
        Public Property LimitNumberOfResults As Integer
        Public Property SilentMode As Boolean
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Messaging

    Partial Public Class SettingsChangedMessage
        Public Property SettingsReferenceString As String
    End Class

End Namespace
