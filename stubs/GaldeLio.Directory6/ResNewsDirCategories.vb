' Stand-in for the maker's GaldeLio.Directory6 library (directory and security database client, not
' served by any registry): the directory's contact categories (a tree of categories) that part 005's
' directory pieces read and write, with their last-modified date, and the category a contact search
' is filtered by. Kept in memory by the open directory.
Imports GaldeLio.Common6

Namespace GaldeLio.Directory6

    Partial Public Class FilterContactsParams
        Public Property SelectedCategory As Category
    End Class

    Partial Public Class DirectoryDatabase

        Private ReadOnly _ContactCategories As New List(Of Category)
        Private _ContactCategoriesModifiedUtc As Date

        Public Function ReadContactCategoriesAsync(silentMode As Boolean) As Task(Of List(Of Category))
            SyncLock _ContactCategories
                Return Task.FromResult(_ContactCategories.ToList())
            End SyncLock
        End Function

        Public Function WriteContactCategoriesAsync(categories As List(Of Category)) As Task(Of BooleanResult)
            SyncLock _ContactCategories
                _ContactCategories.Clear()
                If categories IsNot Nothing Then _ContactCategories.AddRange(categories)
            End SyncLock
            _ContactCategoriesModifiedUtc = Date.UtcNow
            Return Task.FromResult(New BooleanResult(True))
        End Function

        Public Function ReadContactCategoriesLastModifiedDate() As Date
            Return _ContactCategoriesModifiedUtc
        End Function

        Public Sub WriteContactCategoriesLastModifiedDate(value As Date)
            _ContactCategoriesModifiedUtc = value
        End Sub

        Private Sub AddContactCategoriesModifiedSince(sinceUtc As Date, result As List(Of DirectoryElementModifiedSinceResult))
            If _ContactCategoriesModifiedUtc <= sinceUtc Then Exit Sub
            SyncLock _ContactCategories
                result.AddRange(_ContactCategories.Select(Function(c) New DirectoryElementModifiedSinceResult With {.Reference = c.Reference, .LastModifiedUtc = _ContactCategoriesModifiedUtc}))
            End SyncLock
        End Sub

    End Class

End Namespace
