' Stand-in for the maker's GaldeLio.Directory6 library (directory and security database client, not
' served by any registry): the directory's contact categories (a tree of categories) that part 005's
' directory pieces read and write, with their last-modified date, and the category a contact search
' is filtered by. Kept in memory by the open directory. The class sits in a module of the library's
' namespace: callers name it Directory6.Category, or plainly where only the directory is imported,
' while files that import the news database's namespace too get its own Category by that name.
Imports GaldeLio.Common6

Namespace GaldeLio.Directory6

    <Microsoft.VisualBasic.HideModuleName>
    Public Module DirectoryCategories

        ''' <summary>A contact category of the directory (a tree of categories).</summary>
        Public Class Category
            Public Property Reference As Integer
            Public Property ParentReference As Integer
            Public Property Name As String = ""
            Public Property Categories As New List(Of Category)
        End Class

    End Module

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
