' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): what
' part 005's media Web API needs to import files by task (MediaController .ImportCopyAndMove: ImportMediaFile, with
' an importer group's settings). The import task takes the group's source files and imports each
' into the media library kept in memory (the file is recorded as the item's audio, not converted).
Imports System.IO
Imports GaldeLio.Common6
Imports Newtonsoft.Json

Namespace GaldeLio.MyriadDatabaseCore6.ImporterGroups

    Partial Public Class GroupSettings
        ''' <summary>The media id a file goes to (DestinationMediaRangeType SpecificId).</summary>
        Public Property SpecificMediaId As Integer
        ''' <summary>The media ids the files go to, both ends included (DestinationMediaRangeType SpecificIds).</summary>
        Public Property SpecificMediaRangeStartId As Integer
        Public Property SpecificMediaRangeEndId As Integer

        ''' <summary>Where the files go, e.g. "media id 12", "media ids 10 - 20" or "a free Song media id".</summary>
        <JsonIgnore>
        Public ReadOnly Property DestinationMediaSummary As String
            Get
                Select Case DestinationMediaRangeType
                    Case DestinationMediaRangeTypeEnum.SpecificId : Return $"media id {SpecificMediaId}"
                    Case DestinationMediaRangeTypeEnum.SpecificIds : Return $"media ids {SpecificMediaRangeStartId} - {SpecificMediaRangeEndId}"
                    Case Else : Return $"a free {DestinationMediaItemType} media id"
                End Select
            End Get
        End Property
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadMedia
        ''' <summary>The database's media ranges for an item type (ranges carry no item type here, so all the database's ranges).</summary>
        Public Function ReadMediaRanges(itemType As DestinationTypeEnum) As List(Of MediaRange)
            Return ReadMediaRangesAsync().Result
        End Function
    End Class

    ''' <summary>Imports an importer group's source files once: each into the media id its settings give.</summary>
    Public Class ImporterGroupMyriadTask
        Inherits MediaMyriadTaskBase

        Public Class ImporterGroupTaskParams
            Public Property Params As ImporterGroups.GroupSettings
        End Class

        Protected Overrides Async Function RunAsync() As Task(Of BooleanResult)
            Dim settings = TryCast(Params, ImporterGroupTaskParams)?.Params
            If settings Is Nothing Then Return New BooleanResult(False, "No import parameters")
            Dim files As New List(Of String)
            If settings.SourceFileSelectionType = ImporterGroups.GroupSettings.SourceFileSelectionTypeEnum.SpecificFile Then
                files.Add(Path.Combine(settings.FileSourcePath, settings.SpecificSourceFilename))
            ElseIf Directory.Exists(settings.FileSourcePath) Then
                Dim extensions = settings.SourceFilenameExtensions.Split({","c, ";"c, " "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(e) "." & e.Trim.TrimStart("*"c, "."c)).ToList
                files.AddRange(Directory.GetFiles(settings.FileSourcePath).Where(Function(f) extensions.Count = 0 OrElse extensions.Contains(Path.GetExtension(f), StringComparer.OrdinalIgnoreCase)).OrderBy(Function(f) f))
            End If
            files = files.Where(AddressOf File.Exists).ToList
            If files.Count = 0 Then Return New BooleanResult(False, $"No files to import in {settings.SourceLocationDescription}")

            Dim database = Await OpenTaskDatabaseAsync()
            Dim nextInRange = settings.SpecificMediaRangeStartId
            For Each fileName In files
                Dim mediaId As Integer
                Select Case settings.DestinationMediaRangeType
                    Case ImporterGroups.GroupSettings.DestinationMediaRangeTypeEnum.SpecificId
                        mediaId = settings.SpecificMediaId
                    Case ImporterGroups.GroupSettings.DestinationMediaRangeTypeEnum.SpecificIds
                        While nextInRange <= settings.SpecificMediaRangeEndId AndAlso database.Media.ReadItem(nextInRange, True) IsNot Nothing
                            nextInRange += 1
                        End While
                        If nextInRange > settings.SpecificMediaRangeEndId Then Return New BooleanResult(False, $"No free media id left in {settings.DestinationMediaSummary}")
                        mediaId = nextInRange
                    Case Else
                        mediaId = database.Media.FindFirstAvailableIdByItemType(MyriadCore6.MyriadItemTypes.Unknown, False, True, True)
                End Select
                If mediaId <= 0 Then Return New BooleanResult(False, $"No media id for {fileName} ({settings.DestinationMediaSummary})")
                Dim importParams As New MyriadMedia.ImportMediaFileParams With {.Settings = New MyriadMedia.ImportSettings With {.ForceItemTitle = If(settings.UseOverrideItemTitle, settings.OverrideItemTitle, Nothing)}}
                Dim imported = Await database.Media.ImportMediaFileAsync(mediaId, fileName, importParams, True)
                If Not imported.Success Then Return New BooleanResult(False, imported.FailureReason)
                If settings.UseOverrideItemDescription Then imported.MediaItem.ItemDescription = settings.OverrideItemDescription
                If settings.PostImportAction = ImporterGroups.GroupSettings.PostImportActionEnum.Delete Then File.Delete(fileName)
                If settings.DestinationMediaRangeType = ImporterGroups.GroupSettings.DestinationMediaRangeTypeEnum.SpecificId Then Exit For
            Next
            Return New BooleanResult(True)
        End Function
    End Class

End Namespace
