' Keeps a process-wide list of cache entries, each tied to a file on the server's disk, shared by
' all callers and guarded by one lock. Entries can be found by media id plus request type, or by
' request guid. Purge, PurgeAll and CheckCacheSize delete the backing files and drop the entries.
' Items returns a copy, so callers can walk it while other threads change the cache.
Imports GaldeLio.MyriadRemote6.Core

Public Class RESFileCache
    Private Shared ReadOnly _Items As New List(Of RESCacheEntry)
    Private Shared ReadOnly _Lock As New Object

    Public Shared ReadOnly Property Items As List(Of RESCacheEntry)
        Get
            SyncLock _Lock
                ' A copy is returned so that enumerating it cannot clash with Add or Remove on
                ' other threads.
                Return New List(Of RESCacheEntry)(_Items)
            End SyncLock
        End Get
    End Property

    Public Shared Function GetItemByMediaId(mediaId As Integer, entryType As RESCacheEntry.CacheEntryTypeEnum) As RESCacheEntry
        SyncLock _Lock
            ' Only the first match is returned, or Nothing when none exists.
            Return _Items.Where(Function(i) i.MediaId = mediaId AndAlso i.RequestType = entryType).FirstOrDefault
        End SyncLock
    End Function

    Public Shared Function GetItemsByGuid(guid As String) As List(Of RESCacheEntry)
        SyncLock _Lock
            ' The match is an exact string comparison with RequestGuid.ToString, so the caller's
            ' text must use the same format and letter case.
            Return _Items.Where(Function(i) i.RequestGuid.ToString = guid).ToList
        End SyncLock
    End Function

    Public Shared Sub Add(item As RESCacheEntry)
        SyncLock _Lock
            _Items.Add(item)
        End SyncLock
    End Sub

    Public Shared Sub Remove(item As RESCacheEntry)
        SyncLock _Lock
            _Items.Remove(item)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Purge all items for the specified MediaId that hadn't been used later than LastModifiedBefore
    ''' </summary>
    ''' <param name="mediaId"></param>
    ''' <param name="lastModifiedBefore"></param>
    Public Shared Sub Purge(mediaId As Integer, lastModifiedBefore As Date)
        SyncLock _Lock
            ' The matches are copied first because removing from _Items while the Where query is
            ' still running over it would throw.
            Dim candidateItems = _Items.Where(Function(i) i.MediaId = mediaId AndAlso i.EntryLastUsedUtc <= lastModifiedBefore).ToList
            For Each item In candidateItems
                If IO.File.Exists(item.ServerFilename) Then
                    Try
                        IO.File.Delete(item.ServerFilename)
                    Catch ex As Exception
                        ' If the file cannot be deleted, its entry is kept so a later purge can
                        ' retry; an entry whose file is already gone is simply dropped.
                        Continue For
                    End Try
                End If
                _Items.Remove(item)
            Next
        End SyncLock
    End Sub

    Public Shared Sub PurgeAll()
        SyncLock _Lock
            For Each item In _Items
                Try
                    IO.File.Delete(item.ServerFilename)
                Catch ex As Exception
                    ' Ignore
                End Try
            Next
            _Items.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' First drops entries unused for longer than maxAgeSinceLastUse, then evicts the least
    ''' recently used until the total is under the limit. With sizes of 40, 30 and 50 and a limit of
    ''' 100, the total is 120; removing the 40 leaves 80, and the loop stops.
    ''' </summary>
    Public Shared Sub CheckCacheSize(maxCacheSizeBytes As Long, maxAgeSinceLastUse As TimeSpan)
        Try
            Dim cacheItems = Items
            If cacheItems Is Nothing OrElse cacheItems.Count = 0 Then Return

            For Each item In cacheItems
                If item.EntryLastUsedUtc + maxAgeSinceLastUse < Date.UtcNow Then
                    DeleteEntryFile(item)
                    Remove(item)
                End If
            Next

            cacheItems = Items ' We may have purged some items

            ' Negative sizes count as zero.
            Dim cacheSize = cacheItems.Select(Function(f) Max(f.FileSize, 0L)).Sum

            Dim sortedItems As List(Of RESCacheEntry) = cacheItems.OrderBy(Function(item) item.EntryLastUsedUtc).ToList

            ' Purge oldest items first
            For Each item In sortedItems
                If cacheSize < maxCacheSizeBytes Then Exit For
                DeleteEntryFile(item)
                Remove(item)
                cacheSize -= item.FileSize
            Next
        Catch ex As Exception
            ' Ignore problems checking cache size
        End Try
    End Sub

    ''' <summary>
    ''' A missing file is skipped, and a failed delete is ignored.
    ''' </summary>
    Private Shared Sub DeleteEntryFile(item As RESCacheEntry)
        Try
            If IO.File.Exists(item.ServerFilename) Then IO.File.Delete(item.ServerFilename)
        Catch ex As Exception
            ' Ignore
        End Try
    End Sub
End Class
