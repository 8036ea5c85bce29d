Imports System.Runtime.CompilerServices
Imports GaldeLio.MyriadDatabaseCore6.News.Stories

Namespace Database

    ''' <summary>
    ''' NewsDatabase's helpers: the debug text kept while reading, the enter/exit log calls, and
    ''' the filter for attachments that point at a media item.
    ''' </summary>
    Partial Public Class NewsDatabase

        ''' <summary>Messages of reads that failed without failing the caller (send-to locations, categories).</summary>
        Private _DebugText As String = ""

        Private Shared Sub DebugEnterMethod(<CallerMemberName> Optional method As String = "")
            ___BRDebug.EnterMethod2(DebugMode.Database, "", method)
        End Sub

        Private Shared Sub DebugExitMethod(<CallerMemberName> Optional method As String = "")
            ___BRDebug.ExitMethod2(DebugMode.Database, "", method)
        End Sub

        Private Shared Sub DebugInMethod(<CallerMemberName> Optional method As String = "")
            DebugEnterMethod(method)
        End Sub

        Private Shared Sub DebugOutMethod(<CallerMemberName> Optional method As String = "")
            DebugExitMethod(method)
        End Sub

        Private Shared Sub DebugAppendException(ex As Exception)
            ___BRDebug.AppendException2(ex)
        End Sub

        ''' <summary>True for an attachment that names a media item (media id above 0).</summary>
        Private Shared Function HasNonNilMediaId(attachment As StoryMediaAttachment) As Boolean
            Return attachment IsNot Nothing AndAlso attachment.MediaId > 0
        End Function

    End Class

End Namespace
