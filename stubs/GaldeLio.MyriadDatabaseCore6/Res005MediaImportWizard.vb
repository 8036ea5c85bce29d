' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the media
' import wizard that part 005's media import pieces (ConnectionSr-Media
' .ImportMediaFileFromStaging, .ImportFromStagingByTask, .ImportSummaryAndMusic1, .RunMediaImport and
' MediaController .ImportSessionListFile) call. The importer lists files or items, works out where each goes in the media
' library kept in memory (MyriadMedia) and imports them there: a file is recorded as the item's audio,
' no audio is converted. Music1 (Microsoft Access) databases and peak (waveform) scans need programs
' that are not here: those calls fail saying so.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6.MediaImportWizard
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6.MediaImportWizard

    ''' <summary>Which media ids imported items get.</summary>
    Public Enum MediaAllocationTypeEnum
        ''' <summary>The id the item came with (moved by the offset when one is used); items without one get the next free id.</summary>
        FromSource = 0
        ''' <summary>The next free ids from the start id.</summary>
        NextAvailable = 1
    End Enum

    ''' <summary>What happens to an item whose id already holds one in the library.</summary>
    Public Enum OverwriteModeEnum
        SkipExisting = 0
        OverwriteExisting = 1
    End Enum

    Public Enum ImportActionEnum
        Create = 0
        Update = 1
        Skip = 2
    End Enum

    Partial Public Class RemoteMediaImporterSettings
        Public Property UpdateExistingMediaItemsMode As Boolean
        Public Property SetCategory As Boolean
        ''' <summary>The station's category attribute number the items get.</summary>
        Public Property Category As Integer
        Public Property MediaAllocationType As MediaAllocationTypeEnum
        Public Property MediaIdOffset As Integer
        Public Property UseMediaIdOffset As Boolean
        Public Property StartMediaId As Integer = 1
        Public Property SanitiseTitleArtistChevrons As Boolean
        Public Property SetSchedulingInhibited As Boolean
        Public Property SchedulingInhibited As Boolean
        Public Property SetItemType As Boolean
        Public Property ItemType As MyriadItemTypes
        Public Property OverwriteMode As OverwriteModeEnum
        Public Property CallbackId As Integer
        ''' <summary>The extension of the list file the items came from (for the report).</summary>
        Public Property ListFileExtension As String = ""
    End Class

    Partial Public Class MediaImportItem
        Public Property ArtistName As String = ""
        ''' <summary>The item's media file as the client names it (relative to its staging folder).</summary>
        Public Property MediaFile As String = ""
        ''' <summary>The media file on this server.</summary>
        Public Property ResolvedMediaFile As String = ""
        Public Property ItemType As MyriadItemTypes
        Public Property Action As ImportActionEnum
        ''' <summary>Why the item is skipped or failed, if it is.</summary>
        Public Property Message As String = ""
    End Class

    Partial Public Class MediaImportSummary
        Public Property TotalItems As Integer
        Public Property NewItems As Integer
        Public Property UpdatedItems As Integer
        Public Property SkippedItems As Integer
        ''' <summary>Items whose media file is not found.</summary>
        Public Property MissingFiles As Integer
        ''' <summary>The category attribute numbers the items get.</summary>
        Public Property Categories As New List(Of Integer)
        ''' <summary>The first items (as many as the preview allows).</summary>
        Public Property Items As New List(Of MediaImportItem)
    End Class

    ''' <summary>Imports lists of files or items into a station's media library.</summary>
    Public Class MediaImporter

        <Flags>
        Public Enum CreateSummaryEnum
            Files = 1
            Items = 2
            Categories = 4
            FilesItemsAndCategories = 7
            ''' <summary>Where each item goes, and whether it is new, updated or skipped.</summary>
            Destinations = 8
            All = 15
        End Enum

        Private ReadOnly _Database As MyriadDatabase
        Private ReadOnly _StationInfo As StationInfo
        Private ReadOnly _UpdateExistingMediaItems As Boolean
        Private ReadOnly _Items As New List(Of MediaImportItem)
        Private _IdsInUse As New HashSet(Of Integer)
        Private _Summary As New MediaImportSummary

        Public Property SetCategory As Boolean
        Public Property Category As Integer
        Public Property MediaAllocationType As MediaAllocationTypeEnum
        Public Property MediaIdOffset As Integer
        Public Property UseMediaIdOffset As Boolean
        Public Property StartMediaId As Integer = 1
        Public Property SanitiseTitleArtistChevrons As Boolean
        Public Property SetSchedulingInhibited As Boolean
        Public Property SchedulingInhibited As Boolean
        Public Property SetItemType As Boolean
        Public Property ItemType As MyriadItemTypes
        Public Property OverwriteMode As OverwriteModeEnum
        ''' <summary>Whether the files are on a remote client's staging folder (here: no dialogs are shown).</summary>
        Public Property IsRemoteMode As Boolean

        Public Sub New(database As MyriadDatabase, profileName As String, stationInfo As StationInfo, user As MyriadUser, updateExistingMediaItemsMode As Boolean)
            _Database = database
            _StationInfo = stationInfo
            _UpdateExistingMediaItems = updateExistingMediaItemsMode
        End Sub

        ''' <summary>Reads which media ids the library already holds.</summary>
        Public Function InitialiseAsync() As Task
            _IdsInUse = New HashSet(Of Integer)(_Database.Media.ReadIdsInUse(1, Integer.MaxValue, True, True))
            Return Task.CompletedTask
        End Function

        Public Sub SetItems(items As IEnumerable(Of MediaImportItem))
            _Items.Clear()
            If items IsNot Nothing Then _Items.AddRange(items)
        End Sub

        ''' <summary>Adds an item for each file (each file of a folder, and of its subfolders if asked); the title is the file's name. The number added.</summary>
        Public Function AddFilesAsync(files As IEnumerable(Of String), Optional includeSubfolders As Boolean = False, Optional progress As ProgressClass = Nothing) As Task(Of IntegerResult)
            Dim added = 0
            For Each path In files
                Dim found = If(IO.Directory.Exists(path), IO.Directory.GetFiles(path, "*", If(includeSubfolders, IO.SearchOption.AllDirectories, IO.SearchOption.TopDirectoryOnly)), {path})
                For Each file In found
                    _Items.Add(New MediaImportItem With {.MediaFile = file, .ResolvedMediaFile = file, .ItemTitle = IO.Path.GetFileNameWithoutExtension(file)})
                    added += 1
                Next
            Next
            Return Task.FromResult(New IntegerResult(added))
        End Function

        ''' <summary>
        ''' Works out the summary: with Destinations, each item's media id (by the allocation type) and
        ''' whether it is new, updated or skipped (checkExistingItems: by what the library holds); with
        ''' applySettings, the title, type, category and scheduling settings are applied to the items.
        ''' </summary>
        Public Function CreateSummaryAsync(what As CreateSummaryEnum, Optional checkFilesExist As Boolean = True, Optional checkExistingItems As Boolean = True, Optional applySettings As Boolean = True, Optional maxPreviewItems As Integer = 0) As Task
            Dim summary As New MediaImportSummary With {.TotalItems = _Items.Count}
            Dim allocated As New HashSet(Of Integer)
            For Each item In _Items
                If applySettings Then ApplySettingsTo(item)
                If checkFilesExist AndAlso item.ResolvedMediaFile > "" AndAlso Not IO.File.Exists(item.ResolvedMediaFile) Then summary.MissingFiles += 1
                If what.HasFlag(CreateSummaryEnum.Destinations) Then
                    item.MediaId = AllocateMediaId(item.MediaId, allocated)
                    allocated.Add(item.MediaId)
                    Dim exists = checkExistingItems AndAlso _IdsInUse.Contains(item.MediaId)
                    item.Action = If(Not exists, ImportActionEnum.Create, If(_UpdateExistingMediaItems OrElse OverwriteMode = OverwriteModeEnum.OverwriteExisting, ImportActionEnum.Update, ImportActionEnum.Skip))
                    If item.Action = ImportActionEnum.Skip Then item.Message = $"Media item {item.MediaId} already exists"
                End If
                Select Case item.Action
                    Case ImportActionEnum.Create : summary.NewItems += 1
                    Case ImportActionEnum.Update : summary.UpdatedItems += 1
                    Case ImportActionEnum.Skip : summary.SkippedItems += 1
                End Select
            Next
            If what.HasFlag(CreateSummaryEnum.Categories) AndAlso SetCategory AndAlso Category > 0 Then summary.Categories.Add(Category)
            summary.Items.AddRange(If(maxPreviewItems > 0, _Items.Take(maxPreviewItems), _Items))
            _Summary = summary
            Return Task.CompletedTask
        End Function

        ''' <summary>The summary last worked out, its items cut to the first maxPreviewItems (all when 0).</summary>
        Public Function GetSummary(maxPreviewItems As Integer) As MediaImportSummary
            Return New MediaImportSummary With {
                .TotalItems = _Summary.TotalItems, .NewItems = _Summary.NewItems, .UpdatedItems = _Summary.UpdatedItems,
                .SkippedItems = _Summary.SkippedItems, .MissingFiles = _Summary.MissingFiles, .Categories = _Summary.Categories.ToList,
                .Items = If(maxPreviewItems > 0, _Summary.Items.Take(maxPreviewItems), _Summary.Items).ToList}
        End Function

        Private Function AllocateMediaId(sourceId As Integer, allocated As HashSet(Of Integer)) As Integer
            If MediaAllocationType = MediaAllocationTypeEnum.FromSource AndAlso sourceId > 0 Then Return sourceId + If(UseMediaIdOffset, MediaIdOffset, 0)
            Dim id = Math.Max(StartMediaId, 1)
            While _IdsInUse.Contains(id) OrElse allocated.Contains(id)
                id += 1
            End While
            Return id
        End Function

        Private Sub ApplySettingsTo(item As MediaImportItem)
            If SanitiseTitleArtistChevrons Then
                item.ItemTitle = If(item.ItemTitle, "").Replace("<", "(").Replace(">", ")")
                item.ArtistName = If(item.ArtistName, "").Replace("<", "(").Replace(">", ")")
            End If
            If SetItemType Then item.ItemType = ItemType
        End Sub

        ''' <summary>Imports the items (as the summary placed them) into the library; the lines of the report, one an item.</summary>
        Friend Async Function ImportAsync(progress As ProgressClass) As Task(Of List(Of String))
            Dim lines As New List(Of String)
            For Each item In _Items
                progress?.AddAction($"{item.MediaId}: {item.ItemTitle}")
                Dim outcome = If(item.Action = ImportActionEnum.Skip, "Skipped: " & item.Message, Await ImportItemAsync(item))
                lines.Add($"{item.MediaId}|{item.ItemTitle}|{item.ArtistName}|{outcome}")
            Next
            Return lines
        End Function

        Private Async Function ImportItemAsync(item As MediaImportItem) As Task(Of String)
            Dim media = _Database.Media
            Dim stored As MediaItem
            If item.ResolvedMediaFile > "" Then
                Dim imported = Await media.ImportMediaFileAsync(item.MediaId, item.ResolvedMediaFile, New MyriadMedia.ImportMediaFileParams, True)
                If Not imported.Success Then Return "Failed: " & imported.FailureReason
                stored = imported.MediaItem
            Else
                stored = If(media.ReadItem(item.MediaId, True), New MediaItem With {.MediaId = item.MediaId})
            End If
            stored.ItemTitle = item.ItemTitle
            If item.ArtistName > "" Then stored.Artists = New List(Of ArtistInfo) From {New ArtistInfo((Await media.ReadOrInsertArtistNameAsync(item.ArtistName)).Result, item.ArtistName)}
            If SetItemType Then stored.ItemType = ItemType
            Dim stationId = If(_StationInfo?.StationId, 0)
            If SetCategory Then stored.SetFirstAttribute(stationId, AttributeTypeInfo.AttributesTypeEnum.Category, Category)
            If SetSchedulingInhibited Then stored.ItemScheduling(stationId) = New ItemSchedulingInfo With {.SchedulingInhibited = SchedulingInhibited}
            media.WriteItem(stored, MediaItemAdditionalInfoEnum.None, MyriadMedia.WriteMediaItemFlags.None)
            _IdsInUse.Add(item.MediaId)
            Return If(item.Action = ImportActionEnum.Update, "Updated", "Imported")
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>A Music1 database (a Microsoft Access file) whose songs and links can be imported.</summary>
    Public Class Music1Database

        Public Enum M1TypeEnum
            TypeSong = 1
            TypeLink = 2
            Songs = TypeSong
            Links = TypeLink
        End Enum

        Public Property OriginalDatabaseFile As String = ""
        ''' <summary>The Microsoft Access (OLE DB) providers found on this machine.</summary>
        Public ReadOnly Property MSAccessProviders As New List(Of String)

        Public Sub New(silentMode As Boolean)
        End Sub

        ''' <summary>Lists the OLE DB providers for Access installed here (none where OLE DB is missing).</summary>
        Public Sub EnumMSAccessProviders()
            MSAccessProviders.Clear()
            Try
                Using reader = Data.OleDb.OleDbEnumerator.GetRootEnumerator()
                    While reader.Read()
                        Dim name = CStr(reader("SOURCES_NAME"))
                        If name.StartsWith("Microsoft.Jet.OLEDB", StringComparison.OrdinalIgnoreCase) OrElse name.StartsWith("Microsoft.ACE.OLEDB", StringComparison.OrdinalIgnoreCase) Then MSAccessProviders.Add(name)
                    End While
                End Using
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>The items of these types: an empty list for no types; the Music1 tables are not read here, so otherwise it fails saying so.</summary>
        Public Function ReadMediaAsync(itemTypes As M1TypeEnum()) As Task(Of List(Of MediaImportItem))
            If itemTypes Is Nothing OrElse itemTypes.Length = 0 Then Return Task.FromResult(New List(Of MediaImportItem))
            If Not IO.File.Exists(OriginalDatabaseFile) Then Throw New IO.FileNotFoundException("Music1 database not found", OriginalDatabaseFile)
            Throw New InvalidOperationException($"The Music1 database '{IO.Path.GetFileName(OriginalDatabaseFile)}' cannot be read here ({MSAccessProviders.Count} Microsoft Access providers found).")
        End Function

    End Class

    Partial Public Class MyriadMedia
        Partial Public Class ImportTransportFileParams
            Inherits ImportMediaFileParams
        End Class
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.MyriadTasks

    ''' <summary>Imports a list of items (RunMediaImport) into the media library, then writes the import's report in the logs' ImportWizard folder.</summary>
    Public Class MediaListImporterMyriadTask
        Inherits MediaMyriadTaskBase

        Public Class MediaListImporterMyriadTaskParams
            Public Property StationInfo As StationInfo
            Public Property Settings As RemoteMediaImporterSettings
            Public Property ProgressTracker As ProgressClassTracker
            Public Property FileExtension As String = ""
            Public Property Items As New List(Of MediaImportItem)
        End Class

        Protected Overrides Async Function RunAsync() As Task(Of BooleanResult)
            Dim p = TryCast(Params, MediaListImporterMyriadTaskParams)
            If p?.Settings Is Nothing Then Return New BooleanResult(False, "No import parameters")
            Dim database As New MyriadDatabase(New SharedSettings.FileLocationsClass, DatabaseName, Nothing, True)
            Await database.OpenDatabaseAsync(DatabaseName, "", New OpenDatabaseParams(True, False))
            Dim s = p.Settings
            Dim importer As New MediaImporter(database, "", p.StationInfo, database.CurrentUser, s.UpdateExistingMediaItemsMode) With {
                .SetCategory = s.SetCategory, .Category = s.Category, .MediaAllocationType = s.MediaAllocationType, .MediaIdOffset = s.MediaIdOffset,
                .UseMediaIdOffset = s.UseMediaIdOffset, .StartMediaId = s.StartMediaId, .SanitiseTitleArtistChevrons = s.SanitiseTitleArtistChevrons,
                .SetSchedulingInhibited = s.SetSchedulingInhibited, .SchedulingInhibited = s.SchedulingInhibited, .SetItemType = s.SetItemType,
                .ItemType = s.ItemType, .OverwriteMode = s.OverwriteMode, .IsRemoteMode = True}
            Await importer.InitialiseAsync()
            importer.SetItems(p.Items)
            Await importer.CreateSummaryAsync(MediaImporter.CreateSummaryEnum.All)
            Dim lines = Await importer.ImportAsync(p.ProgressTracker)
            Dim folder = IO.Path.Combine(database.FileLocations.Logs, "ImportWizard")
            IO.Directory.CreateDirectory(folder)
            Dim rows = lines.Select(Function(l) "<tr><td>" & String.Join("</td><td>", l.Split("|"c).Select(Function(c) Net.WebUtility.HtmlEncode(c))) & "</td></tr>")
            IO.File.WriteAllText(IO.Path.Combine(folder, $"Imported Media {Date.Now:yyyy-MM-dd HH-mm-ss}_{If(p.StationInfo?.StationId, 0)}_{TaskGuid:N}.html"),
                                 $"<html><body><h1>Imported media{If(p.FileExtension > "", " (" & p.FileExtension & ")", "")}</h1><table>{String.Concat(rows)}</table></body></html>")
            Dim failed = lines.Where(Function(l) l.Contains("|Failed: ")).ToList
            Return If(failed.Count = 0, New BooleanResult(True), New BooleanResult(False, $"{failed.Count} of {lines.Count} items failed to import"))
        End Function
    End Class

    ''' <summary>Processes a media item (its peak file). No audio engine is here to scan the audio, so making a peak file fails saying so.</summary>
    Public Class ProcessMediaItemMyriadTask
        Inherits MediaMyriadTaskBase

        Public Class ProcessMediaItemTaskParams
            Public Property MediaId As Integer
            Public Property GeneratePeakFile As Boolean
            Public Property ForcePeakFileScan As Boolean
        End Class

        Protected Overrides Async Function RunAsync() As Task(Of BooleanResult)
            Dim p = TryCast(Params, ProcessMediaItemTaskParams)
            If p Is Nothing Then Return New BooleanResult(False, "No media item parameters")
            Dim database = Await OpenTaskDatabaseAsync()
            If database.Media.ReadItem(p.MediaId, True) Is Nothing Then Return New BooleanResult(False, $"Media item {p.MediaId} not found")
            If p.GeneratePeakFile Then Return New BooleanResult(False, "No audio engine is here to scan the item's audio for its peak file.")
            Return New BooleanResult(True)
        End Function
    End Class

End Namespace
