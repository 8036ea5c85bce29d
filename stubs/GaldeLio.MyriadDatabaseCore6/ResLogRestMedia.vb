' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (Myriad database client, not served
' by any registry): the media item file members part 005's media read piece of ConnectionSr (Log .EditChecksAndMediaItemReads) calls.
' An item's files are those GetItemFilename names; a deleted item is kept with its DeleteDateTime (the
' time it was deleted) and listed as a previous version of its id.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadMedia

        ''' <summary>The deleted items, each with the time it was deleted as its DeleteDateTime.</summary>
        Private ReadOnly _PreviousVersions As New List(Of MediaItem)

        ''' <summary>The folder that holds the item's files.</summary>
        Public Function GetMediaItemBasePath(mediaId As Integer, locationType As DataLocations.LocationTypeEnum) As String
            Return IO.Path.GetDirectoryName(GetItemFilename(mediaId, 0))
        End Function

        ''' <summary>The item's files: those in its folder named after its id.</summary>
        Public Function GetMediaItemFiles(mediaId As Integer, locationType As DataLocations.LocationTypeEnum, includeSubFolders As Boolean) As List(Of String)
            Dim folder = GetMediaItemBasePath(mediaId, locationType)
            If Not IO.Directory.Exists(folder) Then Return New List(Of String)
            Return IO.Directory.GetFiles(folder, IO.Path.GetFileNameWithoutExtension(GetItemFilename(mediaId, 0)) & ".*",
                                         If(includeSubFolders, IO.SearchOption.AllDirectories, IO.SearchOption.TopDirectoryOnly)).ToList()
        End Function

        ''' <summary>The name and size of the item's audio file.</summary>
        Public Function ReadMediaItemFileInfo(mediaId As Integer) As ReadMediaItemFileInfoResult
            Dim file As New IO.FileInfo(GetItemFilename(mediaId, 0))
            Return New ReadMediaItemFileInfoResult With {.FileName = file.Name, .FileSize = If(file.Exists, file.Length, 0)}
        End Function

        ''' <summary>The deleted versions of the item (deleted before the time, when one is given), newest first, at most maximumCount of them when it is given.</summary>
        Public Function ReadMediaItemPreviousVersions(mediaId As Integer, maximumCount As Integer?, beforeDateUtc As Date?) As ObjectResult(Of List(Of DeletedItemInfo))
            SyncLock _PreviousVersions
                Dim versions = _PreviousVersions.Where(Function(i) i.MediaId = mediaId).Select(Function(i) New DeletedItemInfo With {.MediaId = mediaId, .DeletedDateUtc = i.DeleteDateTime.Value.ToUniversalTime}).
                    Where(Function(v) Not beforeDateUtc.HasValue OrElse v.DeletedDateUtc < beforeDateUtc.Value).OrderByDescending(Function(v) v.DeletedDateUtc)
                Return New ObjectResult(Of List(Of DeletedItemInfo))(versions.Take(If(maximumCount, Integer.MaxValue)).ToList)
            End SyncLock
        End Function

    End Class

End Namespace
