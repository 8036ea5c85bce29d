' The news database interface of the maker's GaldeLio.MyriadDatabaseCore6 library (namespace
' GaldeLio.MyriadDatabaseCore6.News.Database), which no registry serves. It lives here, in the news
' library, and not in stubs/, because its members take this library's own types (NewsSource,
' TwitterRssInfo, CategoryTypeEnum and NewsDatabase's event handler delegates), which a library
' below this one cannot name. Its members are those that NewsDatabase and MyriadNewsDatabase4
' implement; part 005 holds either through it.
Namespace Global.GaldeLio.MyriadDatabaseCore6.News.Database

    ''' <summary>
    ''' Because it inherits INotifyPropertyChanged, any implementer must raise PropertyChanged, and
    ''' a holder can watch property changes through this interface alone.
    ''' </summary>
    Public Interface INewsDatabase
        Inherits System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' ObjectResult carries the value along with Success and any error message or exception, as
        ''' the nested result classes below show, so callers check Success before using the value.
        ''' </summary>
        Function ReadBulletinAsync(reference As Integer) As Task(Of ObjectResult(Of Bulletins.Bulletin))
        ''' <summary>
        ''' Bulletin search takes the same SearchStoriesParams as story search but returns the
        ''' bulletin page type nested below.
        ''' </summary>
        Function SearchNewsBulletinsAsync(params As Stories.SearchStoriesParams) As Task(Of SearchNewsBulletinsResults)
        ''' <summary>
        ''' A Sub despite its name. Callers get no Task, so they cannot await it or see whether it
        ''' finished or failed.
        ''' </summary>
        Sub AddEventToDirectoryAsync(eventItem As Global.GaldeLio.Directory6.EventItem)
        ''' <summary>
        ''' Returns a bare Task with no result object, so a caller learns that the move finished by
        ''' awaiting it.
        ''' </summary>
        Function MoveItemToCategoryAsync(itemType As Enums.NewsItemTypeEnum, reference As Integer, newCategory As Integer, silentMode As Boolean) As Task
        Function WriteCategoriesAsync(catType As Global.GaldeLio.MyriadNewsDatabaseCore6.Database.CategoryTypeEnum, categories As List(Of Category)) As Task(Of BooleanResult)
        Function ReadStoryCategoriesAsync() As Task(Of ObjectResult(Of List(Of Category)))
        Function WriteStoryCategoriesAsync(categories As List(Of Category)) As Task(Of BooleanResult)
        Function ReadCategoriesAsync(catType As Global.GaldeLio.MyriadNewsDatabaseCore6.Database.CategoryTypeEnum) As Task(Of ObjectResult(Of List(Of Category)))
        Function IsNewsCategoryInUseAsync(category As Integer) As Task(Of BooleanResult)
        ''' <summary>
        ''' There is no Async suffix, yet it returns a Task, so the icons, keyed by string and held
        ''' as raw bytes, are reached by awaiting.
        ''' </summary>
        Function GetCategoryIcons() As Task(Of ObjectResult(Of Dictionary(Of String, Byte())))
        ''' <summary>
        ''' The date, story reference and Guid are all nullable, so a caller may pass Nothing for
        ''' any of them.
        ''' </summary>
        Function WriteNewsSourceLastCheckedAsync(source As Global.GaldeLio.MyriadNewsDatabaseCore6.Sources.NewsSource, lastRetrievedDateUtc As Date?, lastStoryReference As Integer?, lastStoryGuid As Guid?, silentMode As Boolean) As Task
        Function WriteNewsSourceAsync(source As Global.GaldeLio.MyriadNewsDatabaseCore6.Sources.NewsSource, silentMode As Boolean) As Task(Of BooleanResult)
        ''' <summary>
        ''' Takes a SqlConnection that the caller supplies, which ties every implementer and caller
        ''' to System.Data.SqlClient.
        ''' </summary>
        Function WriteNewsSourceInternalAsync(cn As Global.System.Data.SqlClient.SqlConnection, source As Global.GaldeLio.MyriadNewsDatabaseCore6.Sources.NewsSource, silentMode As Boolean) As Task
        ''' <summary>
        ''' The result tuples have no field names, so callers read them as Item1, Item2 and Item3.
        ''' </summary>
        Function ReadNewsSourceRangesAsync(excludeId As Integer) As Task(Of List(Of Tuple(Of String, Integer, Integer)))
        Function SaveSourcesEnabledAsync(sources As IEnumerable(Of Global.GaldeLio.MyriadNewsDatabaseCore6.Sources.NewsSource)) As Task
        Function ReadStoryFromOriginalAudioFileAsync(sourceReference As Integer, filename As String) As Task(Of ObjectResult(Of Stories.Story))
        Function ReadStoryAsync(reference As Integer) As Task(Of ObjectResult(Of Stories.Story))
        ''' <summary>
        ''' Overloaded by parameter type: an Integer argument reaches the reference form above, and
        ''' a Guid reaches this one.
        ''' </summary>
        Function ReadStoryAsync(guid As Guid) As Task(Of ObjectResult(Of Stories.Story))
        Function ReadStoryInfoAsync(reference As Integer) As Task(Of Stories.StoryInfo)
        Function ReadStoryInfoAsync(guid As Guid) As Task(Of Stories.StoryInfo)
        Function ArchiveStoryAsync(reference As Integer) As Task(Of BooleanResult)
        Function SearchNewsStoriesEditHistoryAsync(params As SearchNewsEditHistoryParams) As Task(Of ObjectResult(Of List(Of EditHistoryItem)))
        Function ReadStoryEditHistoryAsync(storyReference As Integer) As Task(Of ObjectResult(Of List(Of EditHistoryItem)))
        Function ReadBulletinEditHistoryAsync(reference As Integer) As Task(Of ObjectResult(Of List(Of EditHistoryItem)))
        Function WriteStoryAsync(story As Stories.Story, updateMediaItems As Boolean) As Task(Of IntegerResult)
        Function DeleteStoryImageAttachmentAsync(storyReference As Integer, filename As String) As Task(Of BooleanResult)
        Function WriteBulletinCategoriesAsync(categories As List(Of Category)) As Task(Of BooleanResult)
        Function DeleteStoryAsync(Reference As Integer) As Task(Of BooleanResult)
        Function ReadTotalNumberStoriesAsync() As Task(Of IntegerResult)
        ''' <summary>
        ''' Same name as the member above. Supplying a date picks this overload, whose date
        ''' parameter is named as UTC.
        ''' </summary>
        Function ReadTotalNumberStoriesAsync(createdSinceUtc As Date) As Task(Of IntegerResult)
        ''' <summary>
        ''' The Task holds a bare Integer, not a result object like most members here, so there is
        ''' no Success or error to check.
        ''' </summary>
        Function GetNextChildStoryCategoryReference(category As Category, silentMode As Boolean) As Task(Of Integer)
        Function AddToEditHistoryAsync(itemType As Enums.NewsItemTypeEnum, reference As Integer, historyDateUtc As Date, notes As String) As Task(Of BooleanResult)
        Function DeleteBulletinAsync(reference As Integer) As Task(Of BooleanResult)
        Function SetLastItemFiledAsync(ItemType As Enums.NewsItemTypeEnum, ItemDate As Date) As Task(Of BooleanResult)
        Function SetLastCapturedAudioAsync(mediaId As Integer, dateUtc As Date) As Task
        Function WriteTwitterRssLastUpdatesAsync(items As List(Of Global.GaldeLio.MyriadNewsDatabaseCore6.Capture.TwitterRssInfo)) As Task
        Function DestinationContainsItemsAsync(category As Category) As Task(Of Boolean)
        Function ReadDatabaseSettingsAsync() As Task(Of ObjectResult(Of NewsDatabaseSettings))
        Function WriteDatabaseSettingsAsync(settings As NewsDatabaseSettings) As Task(Of BooleanResult)
        Function ReadStoryPrioritiesAsync() As Task(Of ObjectResult(Of List(Of Category)))
        ''' <summary>
        ''' This and ReadDatabaseSettingsAsync above have the same signature and return type. Only
        ''' the implementer's code tells them apart.
        ''' </summary>
        Function GetDatabaseSettingsAsync() As Task(Of ObjectResult(Of NewsDatabaseSettings))
        Function IsNewsPriorityInUseAsync(priority As Integer) As Task(Of BooleanResult)
        Function PublishNewsStoryToSendToAsync(storyReference As Integer, sendToLocationId As Integer, params As SendTo.SendToParams) As Task(Of BooleanResult)
        Function ReadSendToLocationImageAsync(sendToLocationId As Integer) As Task(Of ObjectResult(Of Byte()))
        ''' <summary>
        ''' This also returns a Task without the Async suffix, so it must be awaited to get the
        ''' location names.
        ''' </summary>
        Function ReadNewsLocationNames() As Task(Of ObjectResult(Of List(Of String)))
        Function SearchStoriesAsync(params As Stories.SearchStoriesParams) As Task(Of SearchNewsStoriesResults)
        Function WriteBulletinAsync(bulletin As Bulletins.Bulletin) As Task(Of IntegerResult)
        Function ReadStoryImageAttachmentInfosAsync(storyReference As Integer) As Task(Of ObjectResult(Of List(Of String)))
        Function ReadStoryImageAttachmentAsync(storyReference As Integer, filename As String) As Task(Of ObjectResult(Of Byte()))
        Function AddStoryImageAttachmentAsync(storyReference As Integer, filename As String, data As Byte()) As Task(Of StringResult)
        Function DeleteNewsStoryMediaAttachmentAsync(mediaId As Integer) As Task(Of BooleanResult)
        Function IsBulletinCategoryInUseAsync(category As Integer) As Task(Of BooleanResult)
        ''' <summary>
        ''' The Default modifier lets an implementer be indexed directly, as db(name, fallback),
        ''' with both arguments given each time.
        ''' </summary>
        Default Property Setting(settingName As String, defaultValue As String) As String
        Property DatabaseName As String
        Property DatabaseDescription As DatabaseDescription
        Function GetDatabaseConnectionString() As String
        ReadOnly Property AttachmentsRoot As String
        Property CurrentUser As MyriadUser
        Property MediaEngineSettings As Global.GaldeLio.MyriadMediaEngineCore6.MediaEngineSettings
        ''' <summary>
        ''' Closing is synchronous, unlike opening through OpenDatabaseAsync.
        ''' </summary>
        Sub CloseDatabase()
        ''' <summary>
        ''' This and AudioIsInCaptureRange answer synchronously with a BooleanResult, so the caller
        ''' waits until they return.
        ''' </summary>
        Function CanAutoAlterAudio(mediaId As Integer) As BooleanResult
        Function AudioIsInCaptureRange(mediaId As Integer) As BooleanResult
        ''' <summary>
        ''' This is the synchronous form. ReadStoryPrioritiesAsync above returns the same type
        ''' through a Task.
        ''' </summary>
        Function GetStoryPriorities() As ObjectResult(Of List(Of Category))
        Function GetSendToLocations() As ObjectResult(Of List(Of SendTo.SendToLocation))
        Function OpenDatabaseAsync(databaseName As String, databaseConnect As String, appType As Enums.NewsApplicationTypeEnum, silentMode As Boolean) As Task(Of BooleanResult)
        Function ReadSendToLocationsAsync() As Task(Of ObjectResult(Of List(Of SendTo.SendToLocation)))
        Function ReadBulletinCategoriesAsync() As Task(Of ObjectResult(Of List(Of Category)))
        ''' <summary>
        ''' Feeds are written per feed type and source id, using the same TwitterRssInfo type that
        ''' the last-update write takes.
        ''' </summary>
        Function WriteTwitterRssFeedsAsync(type As Global.GaldeLio.MyriadNewsDatabaseCore6.Capture.TwitterRssInfo.FeedTypeEnum, sourceId As Integer, feeds As List(Of Global.GaldeLio.MyriadNewsDatabaseCore6.Capture.TwitterRssInfo), silentMode As Boolean) As Task
        Function ReadDestinationsAsync() As Task(Of ObjectResult(Of List(Of Category)))
        Function DoHouseKeepingAsync(silentMode As Boolean) As Task
        Function ArchiveAudioAsync(storyReference As Integer, mediaIds As List(Of Integer), silentMode As Boolean) As Task
        ''' <summary>
        ''' Another Sub named Async: sending statistics gives callers nothing to await.
        ''' </summary>
        Sub SendDatabaseStatisticsAsync(sharedProps As Dictionary(Of String, String), silentMode As Boolean)
        Function GetBulletinCategories() As ObjectResult(Of List(Of Category))
        Function GetStoryCategories() As ObjectResult(Of List(Of Category))
        Function GetCategoryByReference(reference As Integer) As Category
        ''' <summary>
        ''' The result comes back through the ByRef categoryOut rather than a return value, so
        ''' callers pass a variable to receive it.
        ''' </summary>
        Sub FindCategory(reference As Integer, category As Category, ByRef categoryOut As Category)
        Function GetNewCategoryReference(catType As Global.GaldeLio.MyriadNewsDatabaseCore6.Database.CategoryTypeEnum, newCategory As Category, rootCategories As List(Of Category)) As Integer
        ''' <summary>
        ''' It both returns an Integer and takes count ByRef, so the caller's variable may change as
        ''' well as a value being returned.
        ''' </summary>
        Function GetCategoryDescendantCount(cat As Category, ByRef count As Integer) As Integer
        Function GetNewStory() As ObjectResult(Of Stories.Story)
        ''' <summary>
        ''' The events reuse NewsDatabase's own delegate types, so a handler written for
        ''' NewsDatabase attaches to any implementer unchanged.
        ''' </summary>
        Event BulletinSaved As Global.GaldeLio.MyriadNewsDatabaseCore6.Database.NewsDatabase.BulletinSavedEventHandler
        Event ItemDeleted As Global.GaldeLio.MyriadNewsDatabaseCore6.Database.NewsDatabase.ItemDeletedEventHandler
        Event StoryWritten As Global.GaldeLio.MyriadNewsDatabaseCore6.Database.NewsDatabase.StoryWrittenEventHandler
        Event HouseKeepingStarted As Global.GaldeLio.MyriadNewsDatabaseCore6.Database.NewsDatabase.HouseKeepingStartedEventHandler
        Event HouseKeepingCategory As Global.GaldeLio.MyriadNewsDatabaseCore6.Database.NewsDatabase.HouseKeepingCategoryEventHandler
        Event HouseKeepingFinished As Global.GaldeLio.MyriadNewsDatabaseCore6.Database.NewsDatabase.HouseKeepingFinishedEventHandler
        Property SharedSettings As SharedSettings
        Property MyriadDatabaseName As String
        Property DirectoryDatabase As Global.GaldeLio.Directory6.DirectoryDatabase
        Property MyriadDatabase As MyriadDatabase
        Property DatabaseSettings As NewsDatabaseSettings

        ''' <summary>A page of story search results (StoryInfo items), or the error that stopped the search.</summary>
        Class SearchNewsStoriesResults
            Inherits ObjectResult(Of List(Of Stories.StoryInfo))

            ''' <summary>
            ''' An empty result starts as a success. No list is passed to the base class here.
            ''' </summary>
            Public Sub New()
                Success = True
            End Sub

            ''' <summary>
            ''' Passes the list, message and optional exception straight to ObjectResult. The paging
            ''' properties below keep their defaults, 0 and False, until set.
            ''' </summary>
            Public Sub New(result As List(Of Stories.StoryInfo), errorMessage As String, Optional ex As Exception = Nothing)
                MyBase.New(result, errorMessage, ex)
            End Sub

            ''' <summary>
            ''' Builds the result from an exception alone, with no list.
            ''' </summary>
            Public Sub New(ex As Exception)
                MyBase.New(ex)
            End Sub

            ''' <summary>Where in the whole result this page starts.</summary>
            Public Property ResultsStartOffset As Integer

            ''' <summary>True when more results follow this page.</summary>
            Public Property MoreResultsAvailable As Boolean

        End Class

        ''' <summary>A page of bulletin search results (BulletinInfo items), or the error that stopped the search.</summary>
        Class SearchNewsBulletinsResults
            Inherits ObjectResult(Of List(Of Bulletins.BulletinInfo))

            ''' <summary>
            ''' As with story results, an empty bulletin result starts as a success, and paging
            ''' reads 0 and False until set.
            ''' </summary>
            Public Sub New()
                Success = True
            End Sub

            Public Sub New(result As List(Of Bulletins.BulletinInfo), errorMessage As String, Optional ex As Exception = Nothing)
                MyBase.New(result, errorMessage, ex)
            End Sub

            Public Sub New(ex As Exception)
                MyBase.New(ex)
            End Sub

            ''' <summary>Where in the whole result this page starts.</summary>
            Public Property ResultsStartOffset As Integer

            ''' <summary>True when more results follow this page.</summary>
            Public Property MoreResultsAvailable As Boolean

        End Class

    End Interface

End Namespace
