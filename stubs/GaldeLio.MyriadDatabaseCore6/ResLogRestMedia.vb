' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (Myriad database client, not served
' by any registry): the media item file members part 005's media read piece of ConnectionSr (Log .5) calls.
' An item's files are those GetItemFilename names; no earlier versions of an item are kept here.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadMedia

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

        ''' <summary>Earlier versions of the item: none are kept here.</summary>
        Public Function ReadMediaItemPreviousVersions(mediaId As Integer, maximumCount As Integer?, beforeDateUtc As Date?) As ObjectResult(Of List(Of DeletedItemInfo))
            Return New ObjectResult(Of List(Of DeletedItemInfo))(New List(Of DeletedItemInfo))
        End Function

    End Class

End Namespace
