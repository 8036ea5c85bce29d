Imports GaldeLio.MyriadDatabaseCore6.News.Stories

Namespace LegacyMyriad4

    Partial Public Class MyriadNewsDatabase4

        ''' <summary>The debug level of this class's log lines (passed to the log calls as DebugMode).</summary>
        Private ReadOnly Property DebugMode As DebugMode = GaldeLio.Common6.DebugMode.Database

        ''' <summary>True for an attachment that names a media item (media id above 0).</summary>
        Private Shared Function IsActiveAttachment(attachment As StoryMediaAttachment) As Boolean
            Return attachment IsNot Nothing AndAlso attachment.MediaId > 0
        End Function

    End Class

End Namespace
