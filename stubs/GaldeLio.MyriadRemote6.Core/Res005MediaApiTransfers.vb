' Stand-in for the maker's GaldeLio.MyriadRemote6.Core library (not served by any registry): the
' conversions, cached files and upload answers of part 005's media Web API (MediaController .UploadMediaFileAndCreateTransportFile, .TransportFileExportAndDownload, .ExportClosure:
' uploads, transport files). Plain data; the cache entry's times are kept for real.
Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Class ConversionManager
        ''' <summary>The conversions running, by their key.</summary>
        Public Shared ReadOnly Property Items As Concurrent.ConcurrentDictionary(Of String, MyriadCore6.ConversionProgress)
            Get
                Return _ByKey
            End Get
        End Property
    End Class

    Partial Public Class RESCacheEntry
        ''' <summary>When the item was last changed as the cached file was made from it.</summary>
        Public Property ItemLastModifiedUtc As Date

        Public Sub New()
        End Sub

        ''' <summary>A file made for the item (by the request with the GUID), cached until unused.</summary>
        Public Sub New(mediaId As Integer, requestGuid As Guid, serverFilename As String, requestType As CacheEntryTypeEnum, itemLastModifiedUtc As Date)
            Me.MediaId = mediaId
            Me.RequestGuid = requestGuid
            Me.ServerFilename = serverFilename
            Me.RequestType = requestType
            Me.ItemLastModifiedUtc = itemLastModifiedUtc
            If IO.File.Exists(serverFilename) Then FileSize = New IO.FileInfo(serverFilename).Length
            UpdateLastUsed()
        End Sub

        Public Sub UpdateLastUsed()
            EntryLastUsedUtc = Date.UtcNow
        End Sub
    End Class

    Partial Public Class UploadMediaFileResult
        ''' <summary>The levels of the uploaded file as imported.</summary>
        Public Property MediaItemsLevel As MyriadMediaEngineCore6.MediaItemLevels
    End Class

End Namespace
