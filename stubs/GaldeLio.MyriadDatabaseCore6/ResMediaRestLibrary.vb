' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' further media library members the remote edit server's media Web API (part 005, MediaController
' pieces) calls, on the items ResMediaLibrary.vb and NewsMediaClient.vb keep in memory.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadMedia

        ''' <summary>The item as stored (one copy serves every station here), or a failed result when there is none.</summary>
        Public Function ReadItemAsync(mediaId As Integer, stationId As Integer, stationAttributesId As Integer, additionalInfo As MediaItemAdditionalInfoEnum, extraInfo As MediaItemExtraInfoEnum, silentMode As Boolean) As Task(Of ObjectResult(Of MediaItem))
            Return ReadItemAsync(mediaId)
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadMedia

        Partial Public Class ImportMediaFileParams

            Public Sub New()
            End Sub

            Public Sub New(flags As ImportFlags)
                Me.Flags = flags
            End Sub

        End Class

        Partial Public Class ImportSettings
            ''' <summary>The item type the import gives the item (Nothing keeps the type found).</summary>
            Public Property ForceItemType As MediaItemTypes?
        End Class

    End Class

    Partial Public Class ImportMediaMyriadTask

        Partial Public Class ImportMediaTaskParams
            ''' <summary>Whether the staged file's folder goes too once the import succeeds.</summary>
            Public Property DeleteSourceFolderOnSuccess As Boolean
        End Class

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.MyriadTasks

    Partial Public Class MyriadTaskManager

        ''' <summary>The ids of the unfinished import tasks the manager holds for the media item.</summary>
        Public Function GetExistingMediaTasks(mediaId As Integer) As List(Of Guid)
            Return ActiveTasks.OfType(Of ImportMediaMyriadTask).
                Where(Function(t) t.Status <> MyriadTaskBase.TaskStatusEnum.Completed AndAlso t.Status <> MyriadTaskBase.TaskStatusEnum.Failed AndAlso t.Status <> MyriadTaskBase.TaskStatusEnum.Cancelled AndAlso
                          TryCast(t.Params, ImportMediaMyriadTask.ImportMediaTaskParams)?.MediaId = mediaId).
                Select(Function(t) t.TaskGuid).ToList
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class SearchMediaParams
        Public Property SearchOtherInfo As Boolean
        Public Property StationId As Integer
        Public Property AttributesStationId As Integer
        Public Property ItemType As MediaItemTypes = MediaItemTypes.All
        Public Property ForceItemTypes As List(Of MediaItemTypes)
        Public Property OverrideFirstMediaId As Integer?
        Public Property OverrideLastMediaId As Integer?
        Public Property RequiredAttributes As New List(Of ItemAttribute)
        Public Property BasicSearchText As String = ""
        Public Property UseSearchYearRange As Boolean
        Public Property FirstYear As Integer
        Public Property LastYear As Integer
        ''' <summary>No date or hour restrictions are stored here, so this changes nothing.</summary>
        Public Property BypassDateHourRestrictions As Boolean
        Public Property ExtraInfo As MediaItemExtraInfoEnum

        ''' <summary>Whether the item meets the conditions above (title, artist or description for the text, type, id and year ranges, attributes).</summary>
        Public Function Matches(item As MediaItem) As Boolean
            If BasicSearchText > "" AndAlso Not {item.ItemTitle, item.ArtistNames, item.ItemDescription}.Any(Function(t) t IsNot Nothing AndAlso t.IndexOf(BasicSearchText, StringComparison.OrdinalIgnoreCase) >= 0) Then Return False
            If ForceItemTypes IsNot Nothing AndAlso ForceItemTypes.Count > 0 AndAlso Not ForceItemTypes.Contains(CType(item.ItemType, MediaItemTypes)) Then Return False
            If OverrideFirstMediaId.HasValue AndAlso item.MediaId < OverrideFirstMediaId.Value Then Return False
            If OverrideLastMediaId.HasValue AndAlso item.MediaId > OverrideLastMediaId.Value Then Return False
            If UseSearchYearRange AndAlso Not (item.FirstReleaseYear.HasValue AndAlso item.FirstReleaseYear.Value >= FirstYear AndAlso item.FirstReleaseYear.Value <= LastYear) Then Return False
            If Not MatchesTypeAndCategory(item) Then Return False
            Return RequiredAttributes.All(Function(r) item.ItemAttributes.Any(Function(a) a.StationId = r.StationId AndAlso a.AttributeType = r.AttributeType AndAlso a.AttributeNumber = r.AttributeNumber))
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Media.MassChange

    Partial Public Class MassChangeMediaParams
        ''' <summary>The items the change is made to.</summary>
        Public Property MediaIds As New List(Of Integer)
        ''' <summary>The station whose attributes the change reads and writes.</summary>
        Public Property AttributesStationId As Integer
    End Class

    ''' <summary>Checks made on a mass change before its task is created.</summary>
    Public NotInheritable Class MassChangeHelper

        ''' <summary>Throws when there are no parameters or no items to change.</summary>
        Public Shared Sub ValidateParams(params As MassChangeMediaParams, checkMediaIds As Boolean)
            If params Is Nothing Then Throw New InvalidOperationException("No params supplied")
            If checkMediaIds AndAlso (params.MediaIds Is Nothing OrElse params.MediaIds.Count = 0) Then Throw New InvalidOperationException("No Media Ids specified")
        End Sub

        ''' <summary>The parameters carry no notes to check here.</summary>
        Public Shared Sub ValidateParamsNotes(params As MassChangeMediaParams)
            If params Is Nothing Then Throw New InvalidOperationException("No params supplied")
        End Sub

    End Class

    ''' <summary>Makes a mass change to the items in the media library kept in memory: each item must exist; the parameters hold no field values to write, so the items keep theirs.</summary>
    Public Class MassChangeMyriadTask
        Inherits MediaMyriadTaskBase

        Public Class MassChangeTaskParams
            Public Property MassChangeParams As MassChangeMediaParams
            Public Property StationId As Integer
        End Class

        Protected Overrides Async Function RunAsync() As Task(Of BooleanResult)
            Dim p = TryCast(Params, MassChangeTaskParams)
            If p?.MassChangeParams Is Nothing Then Return New BooleanResult(False, "No mass change parameters")
            Dim database = Await OpenTaskDatabaseAsync()
            Dim missing = p.MassChangeParams.MediaIds.Where(Function(id) database.Media.ReadItem(id, True) Is Nothing).ToList
            If missing.Count > 0 Then Return New BooleanResult(False, $"Media items not found: {String.Join(", ", missing)}")
            Return New BooleanResult(True)
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadMedia

        ''' <summary>Whether any future move is kept for the item.</summary>
        Public Function ReadMediaItemHasFutureMoves(mediaId As Integer) As BooleanResult
            SyncLock _FutureMoves
                Return New BooleanResult(_FutureMoves.Any(Function(m) m.MediaId = mediaId))
            End SyncLock
        End Function

    End Class

    Partial Public Class MyriadPermissions
        ''' <summary>Media ids a user may write, both ends included.</summary>
        Public Class MediaItemsWriteRange
            Public Property StartMediaId As Integer
            Public Property EndMediaId As Integer
        End Class
    End Class

    Partial Public Class PublishItemToMixcloudMyriadTask
        ''' <summary>Fails: Mixcloud cannot be reached from here.</summary>
        Protected Overrides Function RunAsync() As Task(Of BooleanResult)
            Return Task.FromResult(New BooleanResult(False, "Mixcloud cannot be reached from here."))
        End Function
    End Class

    ''' <summary>The maker's public data service (artist groups shared between stations); it cannot be reached here, so nothing is uploaded.</summary>
    Partial Public Class MyriadPublicData
        Private ReadOnly _Database As MyriadDatabase

        Public Sub New(database As MyriadDatabase)
            _Database = database
        End Sub

        ''' <summary>False: the public data service cannot be reached, so no artist group is uploaded.</summary>
        Public Function BackgroundUploadArtistGroups() As Boolean
            Return False
        End Function

        ''' <summary>Fails: the public data service that holds the AI system prompts cannot be reached.</summary>
        Public Function ReadAvailableAiSystemPromptsAsync(cultureCode As String) As Task(Of ObjectResult(Of List(Of MPDSystemPrompt)))
            Return Task.FromResult(New ObjectResult(Of List(Of MPDSystemPrompt))(Nothing, "The public data service cannot be reached from here."))
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.MyriadTasks

    Partial Public Class MyriadTaskManager

        ''' <summary>The tasks of the type the manager holds.</summary>
        Public Function GetAllTasksOfType(Of T As MyriadTaskBase)() As List(Of T)
            Return ActiveTasks.OfType(Of T).ToList
        End Function

    End Class

End Namespace
