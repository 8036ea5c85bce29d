' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library, which no registry serves: what part
' 001's media Web API (MediaController) reads from the media library: items by id, as the media items
' list its callers (parts 001 and 005) take and as the plain list part 009 takes, and a range of ids,
' from the library's in-memory store.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>Media items read by id; callers that hold the result as a plain list get the same items.</summary>
    Public Class MediaItemsResult
        Inherits ObjectResult(Of MediaItems)

        Public Sub New(items As MediaItems)
            MyBase.New(items)
        End Sub

        Public Shared Widening Operator CType(value As MediaItemsResult) As ObjectResult(Of List(Of MediaItem))
            If value Is Nothing Then Return Nothing
            Return New ObjectResult(Of List(Of MediaItem))(value.Result?.ToList) With {.Success = value.Success, .ErrorMessage = value.ErrorMessage, .Exception = value.Exception}
        End Operator

    End Class

    Partial Public Class MyriadMedia

        ''' <summary>The items with ids from first to last, in id order (those the library holds).</summary>
        Public Function ReadItemsRangeAsync(firstMediaId As Integer, lastMediaId As Integer, stationReference As Integer, includeDeleted As Boolean, info As MediaItemAdditionalInfoEnum, silentMode As Boolean) As Task(Of MediaItems)
            Dim items As New MediaItems
            For id = firstMediaId To lastMediaId
                Dim item = ReadItem(id, silentMode)
                If item IsNot Nothing Then items.Add(item)
            Next
            Return Task.FromResult(items)
        End Function

    End Class

End Namespace
