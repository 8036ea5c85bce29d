' Stand-in for the maker's GaldeLio.MyriadCore6 library (not served by any registry): what part 005's
' media Web API (MediaController .UploadMediaFileAndCreateTransportFile, .TransportFileExportAndDownload, .ExportClosure: transport files rendered for a user) records on a
' conversion so that a second request for the same render finds it. Plain data.
Namespace GaldeLio.MyriadCore6

    Partial Public Class ConversionProgress
        ''' <summary>Who asked for the conversion.</summary>
        Public Property LoginName As String = ""
        ''' <summary>When the item was last changed as the conversion read it.</summary>
        Public Property ItemLastModified As Date

        ''' <summary>Whether this is the conversion of that user's, of that item as last changed then.</summary>
        Public Function Matches(loginName As String, mediaId As Integer, itemLastModified As Date) As Boolean
            Return String.Equals(Me.LoginName, loginName, StringComparison.OrdinalIgnoreCase) AndAlso Me.MediaId = mediaId AndAlso Me.ItemLastModified = itemLastModified
        End Function
    End Class

End Namespace
