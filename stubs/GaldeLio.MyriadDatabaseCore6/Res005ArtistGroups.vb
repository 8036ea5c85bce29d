' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' artist groups part 005's hub writes and reads, kept in memory. A deleted group is kept marked
' deleted (listed only when deleted ones are asked for) until a restore clears the mark.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class ArtistGroupInfo
        ''' <summary>Whether the group was deleted (it is kept, and can be restored).</summary>
        Public Property IsDeleted As Boolean
    End Class

    Partial Public Class MyriadMedia

        Private ReadOnly _ArtistGroups As New List(Of ArtistGroupInfo)

        Public Function ReadAllArtistGroupsAsync(includeDeleted As Boolean, readMembers As Boolean) As Task(Of ObjectResult(Of List(Of ArtistGroupInfo)))
            SyncLock _ArtistGroups
                Return Task.FromResult(New ObjectResult(Of List(Of ArtistGroupInfo))(_ArtistGroups.Where(Function(g) includeDeleted OrElse Not g.IsDeleted).ToList))
            End SyncLock
        End Function

        ''' <summary>Writes the group (a new one when its id is 0) and answers its id.</summary>
        Public Function WriteArtistGroupAsync(info As ArtistGroupInfo, flags As WriteArtistGroupFlags) As Task(Of IntegerResult)
            If info Is Nothing Then Return Task.FromResult(New IntegerResult(0, "No artist group", Nothing))
            SyncLock _ArtistGroups
                If info.ArtistGroupId <= 0 Then info.ArtistGroupId = If(_ArtistGroups.Any, _ArtistGroups.Max(Function(g) g.ArtistGroupId), 0) + 1
                _ArtistGroups.RemoveAll(Function(g) g.ArtistGroupId = info.ArtistGroupId)
                _ArtistGroups.Add(info)
            End SyncLock
            Return Task.FromResult(New IntegerResult(info.ArtistGroupId))
        End Function

        ''' <summary>Marks the group deleted; False when there is no such group.</summary>
        Public Function DeleteArtistGroupAsync(artistGroupId As Integer) As Task(Of BooleanResult)
            Return MarkArtistGroup(artistGroupId, True)
        End Function

        ''' <summary>Clears the group's deleted mark; False when there is no such group.</summary>
        Public Function RestoreArtistGroupAsync(artistGroupId As Integer) As Task(Of BooleanResult)
            Return MarkArtistGroup(artistGroupId, False)
        End Function

        Private Function MarkArtistGroup(artistGroupId As Integer, deleted As Boolean) As Task(Of BooleanResult)
            SyncLock _ArtistGroups
                Dim group = _ArtistGroups.FirstOrDefault(Function(g) g.ArtistGroupId = artistGroupId)
                If group Is Nothing Then Return Task.FromResult(New BooleanResult(False, $"Artist group {artistGroupId} not found"))
                group.IsDeleted = deleted
            End SyncLock
            Return Task.FromResult(New BooleanResult(True))
        End Function

        Public Function AddArtistToArtistGroupAsync(artistGroupId As Integer, artistId As Integer, flags As WriteArtistGroupFlags) As Task(Of BooleanResult)
            SyncLock _ArtistGroups
                Dim group = _ArtistGroups.FirstOrDefault(Function(g) g.ArtistGroupId = artistGroupId)
                If group Is Nothing Then Return Task.FromResult(New BooleanResult(False, $"Artist group {artistGroupId} not found"))
                If Not group.ArtistIds.Contains(artistId) Then group.ArtistIds.Add(artistId)
            End SyncLock
            Return Task.FromResult(New BooleanResult(True))
        End Function

    End Class

End Namespace
