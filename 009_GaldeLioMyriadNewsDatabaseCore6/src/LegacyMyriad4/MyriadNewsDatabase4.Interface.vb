Imports System.ComponentModel
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Enums
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadNewsDatabaseCore6.Capture
Imports GaldeLio.MyriadNewsDatabaseCore6.Sources

Namespace LegacyMyriad4

    ''' <summary>
    ''' The INewsDatabase members that the legacy (Myriad 4) schema has no table or setting for.
    ''' Part 005 holds a legacy database through INewsDatabase, like a v6 one. What the old schema
    ''' can answer is answered (settings, categories, the connection string); capture sources,
    ''' Twitter/RSS feeds, housekeeping, statistics and media archiving, which only a v6 database
    ''' keeps, report that they are not available instead of doing anything.
    ''' </summary>
    Partial Public Class MyriadNewsDatabase4
        Implements INewsBulletinSr

        ''' <summary>
        ''' The message carried by results from members the legacy schema cannot serve, so callers
        ''' get a reason rather than an exception.
        ''' </summary>
        Private Const NOT_IN_LEGACY_DATABASE As String = "Not available in a legacy (Myriad 4) news database."

        ''' <summary>
        ''' Keys compare without regard to case, so "Volume" and "volume" are one setting. Values
        ''' are held only in this dictionary and are gone when the instance is.
        ''' </summary>
        Private ReadOnly _Settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Maps each handler given through INewsDatabase to the wrapper actually attached to
        ''' StoryWritten. RemoveHandler needs the same wrapper instance, because a freshly built
        ''' lambda would not match it and could not be detached.
        ''' </summary>
        Private ReadOnly _StoryWrittenHandlers As New Dictionary(Of Database.NewsDatabase.StoryWrittenEventHandler, StoryWrittenEventHandler)

        Public Event BulletinSaved As Database.NewsDatabase.BulletinSavedEventHandler Implements INewsDatabase.BulletinSaved
        Public Event ItemDeleted As Database.NewsDatabase.ItemDeletedEventHandler Implements INewsDatabase.ItemDeleted
        Public Event HouseKeepingStarted As Database.NewsDatabase.HouseKeepingStartedEventHandler Implements INewsDatabase.HouseKeepingStarted
        Public Event HouseKeepingCategory As Database.NewsDatabase.HouseKeepingCategoryEventHandler Implements INewsDatabase.HouseKeepingCategory
        Public Event HouseKeepingFinished As Database.NewsDatabase.HouseKeepingFinishedEventHandler Implements INewsDatabase.HouseKeepingFinished

        ''' <summary>Handlers added through INewsDatabase hear this class's own StoryWritten event.</summary>
        Private Custom Event INewsDatabase_StoryWritten As Database.NewsDatabase.StoryWrittenEventHandler Implements INewsDatabase.StoryWritten
            AddHandler(value As Database.NewsDatabase.StoryWrittenEventHandler)
                ' The wrapper only forwards sender and event args to the caller's handler, which
                ' lets a handler of the INewsDatabase delegate type listen to the class's own
                ' StoryWritten event.
                Dim legacyHandler As New StoryWrittenEventHandler(Sub(sender, e) value(sender, e))
                ' Adding the same handler again overwrites its map entry with the new wrapper.
                _StoryWrittenHandlers(value) = legacyHandler
                AddHandler StoryWritten, legacyHandler
            End AddHandler
            RemoveHandler(value As Database.NewsDatabase.StoryWrittenEventHandler)
                Dim legacyHandler As StoryWrittenEventHandler = Nothing
                ' Removing a handler that was never added, or was already removed, does nothing.
                If _StoryWrittenHandlers.TryGetValue(value, legacyHandler) Then
                    RemoveHandler StoryWritten, legacyHandler
                    _StoryWrittenHandlers.Remove(value)
                End If
            End RemoveHandler
            RaiseEvent(sender As Object, e As UnitaryEventArgs(Of NewsItemBase))
            End RaiseEvent
        End Event

#Region "Properties"
        ''' <summary>Settings kept for this session only: the legacy schema has no SettingsV5 table.</summary>
        Default Public Property Setting(settingName As String, defaultValue As String) As String Implements INewsDatabase.Setting
            Get
                Dim value As String = Nothing
                ' An unset name returns defaultValue without storing it, so the next read with a
                ' different default returns that default. A Nothing name makes the dictionary
                ' throw.
                Return If(_Settings.TryGetValue(settingName, value), value, defaultValue)
            End Get
            Set(value As String)
                ' Setting a name that already exists replaces its value.
                _Settings(settingName) = value
            End Set
        End Property

        Public Property DatabaseName As String Implements INewsDatabase.DatabaseName
        Public Property MyriadDatabaseName As String Implements INewsDatabase.MyriadDatabaseName
        Public Property SharedSettings As SharedSettings Implements INewsDatabase.SharedSettings
        Public Property DirectoryDatabase As Global.GaldeLio.Directory6.DirectoryDatabase Implements INewsDatabase.DirectoryDatabase
        Public Property MediaEngineSettings As Global.GaldeLio.MyriadMediaEngineCore6.MediaEngineSettings Implements INewsDatabase.MediaEngineSettings

        Public ReadOnly Property AttachmentsRoot As String Implements INewsDatabase.AttachmentsRoot
            Get
                ' This is the same folder that ReadStoryImageAttachmentAsync and
                ' DeleteStoryImageAttachmentAsync build their file paths under.
                Return IO.Path.Combine(_FileLocations.News, "StoryFiles")
            End Get
        End Property

        Public Function GetDatabaseConnectionString() As String Implements INewsDatabase.GetDatabaseConnectionString
            Return _DatabaseConnectionString
        End Function
#End Region

#Region "Categories"
        Public Function ReadCategoriesAsync(catType As Database.CategoryTypeEnum) As Task(Of ObjectResult(Of List(Of Category))) Implements INewsDatabase.ReadCategoriesAsync
            ' Only story and bulletin categories have legacy tables. Any other type returns a
            ' Nothing result with the message. The delegated task is returned as it is, without
            ' awaiting.
            Select Case catType
                Case Database.CategoryTypeEnum.Story
                    Return ReadStoryCategoriesAsync()
                Case Database.CategoryTypeEnum.Bulletin
                    Return ReadBulletinCategoriesAsync()
                Case Else
                    Return Task.FromResult(New ObjectResult(Of List(Of Category))(Nothing, NOT_IN_LEGACY_DATABASE))
            End Select
        End Function

        Public Async Function WriteCategoriesAsync(catType As Database.CategoryTypeEnum, categories As List(Of Category)) As Task(Of BooleanResult) Implements INewsDatabase.WriteCategoriesAsync
            ' Writes use the same split as reads: story and bulletin go to their own writers, and
            ' any other type returns False with the message.
            Select Case catType
                Case Database.CategoryTypeEnum.Story
                    Return Await WriteStoryCategoriesAsync(categories)
                Case Database.CategoryTypeEnum.Bulletin
                    Return Await WriteBulletinCategoriesAsync(categories)
                Case Else
                    Return New BooleanResult(False, NOT_IN_LEGACY_DATABASE)
            End Select
        End Function

        ''' <summary>The story, bulletin or priority category with this reference, or Nothing.</summary>
        Public Function GetCategoryByReference(reference As Integer) As Category Implements INewsDatabase.GetCategoryByReference
            Dim found As Category = Nothing
            ' Searches the story tree, then bulletin categories, then priorities, and stops at the
            ' first root for which found is set. If a reference appears in more than one list, the
            ' story category wins.
            For Each root In _StoryCategories.Concat(_BulletinCategories).Concat(_StoryPriorities)
                FindCategory(reference, root, found)
                If found IsNot Nothing Then Exit For
            Next
            Return found
        End Function

        ''' <summary>Adds the number of descendants of cat to count and returns it.</summary>
        Public Function GetCategoryDescendantCount(cat As Category, ByRef count As Integer) As Integer Implements INewsDatabase.GetCategoryDescendantCount
            ' The total is carried through the ByRef count, and the recursive call's return value
            ' is ignored, so callers must start count at 0. For example, a category with children
            ' A and B, where A has one child, sets count to 1 for A, 2 for A's child and 3 for B,
            ' and returns 3.
            For Each child As Category In cat.Categories
                count += 1
                GetCategoryDescendantCount(child, count)
            Next
            Return count
        End Function

        ''' <summary>One more than the highest reference in the tree (at least 1).</summary>
        Public Function GetNewCategoryReference(catType As Database.CategoryTypeEnum, newCategory As Category, rootCategories As List(Of Category)) As Integer Implements INewsDatabase.GetNewCategoryReference
            ' References are gathered from every root in rootCategories. For example, a highest
            ' reference of 12 gives 13. An empty tree gives 1.
            Dim refs As New List(Of Integer)
            For Each root In rootCategories
                GetDescendantCategories(root, refs)
            Next
            Return If(refs.Any, refs.Max + 1, 1)
        End Function

        Public Function GetNextChildStoryCategoryReference(category As Category, silentMode As Boolean) As Task(Of Integer) Implements INewsDatabase.GetNextChildStoryCategoryReference
            ' The reference is taken from the whole story tree, not from under the given category.
            ' A highest story reference of 12 gives 13 for any parent.
            Return Task.FromResult(GetNewCategoryReference(Database.CategoryTypeEnum.Story, Nothing, _StoryCategories))
        End Function

        Public Function DestinationContainsItemsAsync(category As Category) As Task(Of Boolean) Implements INewsDatabase.DestinationContainsItemsAsync
            ' Always reports an empty destination, so moving into any category goes ahead without
            ' a warning.
            Return Task.FromResult(False)
        End Function

        Public Function MoveItemToCategoryAsync(itemType As NewsItemTypeEnum, reference As Integer, newCategory As Integer, silentMode As Boolean) As Task Implements INewsDatabase.MoveItemToCategoryAsync
            ' Finishes at once without moving anything.
            Return Task.CompletedTask
        End Function
#End Region

#Region "Stories"
        ''' <summary>
        ''' Lookups by Guid get the message. Reading by integer reference goes through the
        ''' ReadStoryAsync overload that ReadNewsStory calls.
        ''' </summary>
        Public Function ReadStoryAsync(guid As Guid) As Task(Of ObjectResult(Of Story)) Implements INewsDatabase.ReadStoryAsync
            Return Task.FromResult(New ObjectResult(Of Story)(Nothing, NOT_IN_LEGACY_DATABASE))
        End Function

        Public Function ReadStoryInfoAsync(guid As Guid) As Task(Of StoryInfo) Implements INewsDatabase.ReadStoryInfoAsync
            ' Returns a plain Nothing with no message, unlike the other Guid lookups, so callers
            ' must test for Nothing.
            Return Task.FromResult(Of StoryInfo)(Nothing)
        End Function

        Public Function ReadStoryFromOriginalAudioFileAsync(sourceReference As Integer, filename As String) As Task(Of ObjectResult(Of Story)) Implements INewsDatabase.ReadStoryFromOriginalAudioFileAsync
            Return Task.FromResult(New ObjectResult(Of Story)(Nothing, NOT_IN_LEGACY_DATABASE))
        End Function

        Public Function DeleteNewsStoryMediaAttachmentAsync(mediaId As Integer) As Task(Of BooleanResult) Implements INewsDatabase.DeleteNewsStoryMediaAttachmentAsync
            ' Reports failure with the message, while the audio members below simply finish
            ' without doing anything.
            Return Task.FromResult(New BooleanResult(False, NOT_IN_LEGACY_DATABASE))
        End Function

        Public Function ArchiveAudioAsync(storyReference As Integer, mediaIds As List(Of Integer), silentMode As Boolean) As Task Implements INewsDatabase.ArchiveAudioAsync
            Return Task.CompletedTask
        End Function

        Public Function SetLastCapturedAudioAsync(mediaId As Integer, dateUtc As Date) As Task Implements INewsDatabase.SetLastCapturedAudioAsync
            Return Task.CompletedTask
        End Function
#End Region

#Region "Sources, feeds, housekeeping and statistics (v6 only)"
        Public Function WriteNewsSourceLastCheckedAsync(source As NewsSource, lastRetrievedDateUtc As Date?, lastStoryReference As Integer?, lastStoryGuid As Guid?, silentMode As Boolean) As Task Implements INewsDatabase.WriteNewsSourceLastCheckedAsync
            ' Members here that return no result finish at once. Those that return a result report
            ' False or an empty collection, so callers keep running against a legacy database.
            Return Task.CompletedTask
        End Function

        Public Function WriteNewsSourceAsync(source As NewsSource, silentMode As Boolean) As Task(Of BooleanResult) Implements INewsDatabase.WriteNewsSourceAsync
            Return Task.FromResult(New BooleanResult(False, NOT_IN_LEGACY_DATABASE))
        End Function

        Public Function WriteNewsSourceInternalAsync(cn As SqlClient.SqlConnection, source As NewsSource, silentMode As Boolean) As Task Implements INewsDatabase.WriteNewsSourceInternalAsync
            Return Task.CompletedTask
        End Function

        Public Function ReadNewsSourceRangesAsync(excludeId As Integer) As Task(Of List(Of Tuple(Of String, Integer, Integer))) Implements INewsDatabase.ReadNewsSourceRangesAsync
            ' An empty list rather than a failure, so range checks see no other sources to clash
            ' with.
            Return Task.FromResult(New List(Of Tuple(Of String, Integer, Integer)))
        End Function

        Public Function SaveSourcesEnabledAsync(sources As IEnumerable(Of NewsSource)) As Task Implements INewsDatabase.SaveSourcesEnabledAsync
            Return Task.CompletedTask
        End Function

        Public Function WriteTwitterRssLastUpdatesAsync(items As List(Of TwitterRssInfo)) As Task Implements INewsDatabase.WriteTwitterRssLastUpdatesAsync
            Return Task.CompletedTask
        End Function

        Public Function WriteTwitterRssFeedsAsync(type As TwitterRssInfo.FeedTypeEnum, sourceId As Integer, feeds As List(Of TwitterRssInfo), silentMode As Boolean) As Task Implements INewsDatabase.WriteTwitterRssFeedsAsync
            Return Task.CompletedTask
        End Function

        Public Function DoHouseKeepingAsync(silentMode As Boolean) As Task Implements INewsDatabase.DoHouseKeepingAsync
            Return Task.CompletedTask
        End Function

        ''' <summary>
        ''' Despite the name, this Sub does nothing and returns at once, like the statistics one
        ''' below.
        ''' </summary>
        Public Sub AddEventToDirectoryAsync(eventItem As Global.GaldeLio.Directory6.EventItem) Implements INewsDatabase.AddEventToDirectoryAsync
        End Sub

        Public Sub SendDatabaseStatisticsAsync(sharedProps As Dictionary(Of String, String), silentMode As Boolean) Implements INewsDatabase.SendDatabaseStatisticsAsync
        End Sub
#End Region

#Region "INewsSr6 (sources live only in a v6 news database)"
        Public Function ReadNewsSources(locationId As Integer?, silentMode As Boolean) As Task(Of ObjectResult(Of List(Of NewsSource))) Implements INewsSr6.ReadNewsSources
            ' A successful empty list, so source screens show nothing instead of an error.
            Return Task.FromResult(New ObjectResult(Of List(Of NewsSource))(New List(Of NewsSource)))
        End Function

        Public Function WriteNewsSource(source As NewsSource) As Task(Of IntegerResult) Implements INewsSr6.WriteNewsSource
            ' Returns 0 as the new reference together with the message.
            Return Task.FromResult(New IntegerResult(0, NOT_IN_LEGACY_DATABASE))
        End Function

        Public Function DeleteNewsSource(reference As Integer, deleteConfigFile As Boolean, configFile As String) As Task(Of BooleanResult) Implements INewsSr6.DeleteNewsSource
            Return Task.FromResult(New BooleanResult(False, NOT_IN_LEGACY_DATABASE))
        End Function

        Public Function ReadNewsConfigurationFiles() As Task(Of ObjectResult(Of List(Of SourceTemplateInfo))) Implements INewsSr6.ReadNewsConfigurationFiles
            Return Task.FromResult(New ObjectResult(Of List(Of SourceTemplateInfo))(New List(Of SourceTemplateInfo)))
        End Function

        Public Function WriteNewsDatabaseSettings(settings As NewsDatabaseSettings) As Task(Of BooleanResult) Implements INewsSr6.WriteNewsDatabaseSettings
            ' Goes through WriteDatabaseSettingsAsync, so the cached settings are updated here too
            ' when the write succeeds.
            Return WriteDatabaseSettingsAsync(settings)
        End Function
#End Region

    End Class

End Namespace

Namespace LegacyMyriad4

    ''' <summary>
    ''' The INewsSr6 calls of part 005's hub, answered by the legacy database's own members; smart
    ''' info and station look-ups belong to the Myriad database, not a news one.
    ''' </summary>
    Partial Public Class MyriadNewsDatabase4

        ''' <summary>
        ''' The message for INewsSr6 calls that only the Myriad database can answer.
        ''' </summary>
        Private Const NOT_A_NEWS_DATABASE_CALL As String = "Not answered by a news database."

        Public Function SearchNewsStories(params As SearchStoriesParams) As Task(Of INewsDatabase.SearchNewsStoriesResults) Implements INewsSr6.SearchNewsStories
            ' Each member below passes straight through to the matching database member and
            ' returns its task unchanged.
            Return SearchStoriesAsync(params)
        End Function

        Public Function ReadNewsStory(reference As Integer) As Task(Of ObjectResult(Of Story)) Implements INewsSr6.ReadNewsStory
            Return ReadStoryAsync(reference)
        End Function

        Public Function ReadNewsStoryEditHistory(storyReference As Integer) As Task(Of ObjectResult(Of List(Of EditHistoryItem))) Implements INewsSr6.ReadNewsStoryEditHistory
            Return ReadStoryEditHistoryAsync(storyReference)
        End Function

        Public Function ReadNewsStoryImageAttachmentSr(storyReference As Integer, filename As String) As Task(Of ObjectResult(Of Byte())) Implements INewsSr6.ReadNewsStoryImageAttachmentSr
            Return ReadStoryImageAttachmentAsync(storyReference, filename)
        End Function

        Public Function DeleteNewsStoryImageAttachment(storyReference As Integer, filename As String) As Task(Of BooleanResult) Implements INewsSr6.DeleteNewsStoryImageAttachment
            Return DeleteStoryImageAttachmentAsync(storyReference, filename)
        End Function

        Public Function ReadNewsBulletin(reference As Integer) As Task(Of ObjectResult(Of Bulletins.Bulletin)) Implements INewsSr6.ReadNewsBulletin
            Return ReadBulletinAsync(reference)
        End Function

        Public Async Function ReadNewsBulletinInfos(params As SearchStoriesParams) As Task(Of ObjectResult(Of List(Of Bulletins.BulletinInfo))) Implements INewsSr6.ReadNewsBulletinInfos
            ' This is the only member here that awaits, because the search result has to be
            ' rewrapped as an ObjectResult.
            Dim results = Await SearchNewsBulletinsAsync(params)
            ' On success, the list from the search result is returned.
            If results.Success Then Return New ObjectResult(Of List(Of Bulletins.BulletinInfo))(results.Result)
            ' On failure, the result is Nothing and the search's error message and exception are
            ' carried over.
            Return New ObjectResult(Of List(Of Bulletins.BulletinInfo))(Nothing, results.ErrorMessage, results.Exception)
        End Function

        Public Function ReadNewsBulletinEditHistory(reference As Integer) As Task(Of ObjectResult(Of List(Of EditHistoryItem))) Implements INewsSr6.ReadNewsBulletinEditHistory
            Return ReadBulletinEditHistoryAsync(reference)
        End Function

        Public Function IsNewsStoryCategoryInUse(category As Integer) As Task(Of BooleanResult) Implements INewsSr6.IsNewsStoryCategoryInUse
            Return IsNewsCategoryInUseAsync(category)
        End Function

        Public Function IsNewsStoryPriorityInUse(priority As Integer) As Task(Of BooleanResult) Implements INewsSr6.IsNewsStoryPriorityInUse
            Return IsNewsPriorityInUseAsync(priority)
        End Function

        Public Function IsNewsBulletinCategoryInUse(category As Integer) As Task(Of BooleanResult) Implements INewsSr6.IsNewsBulletinCategoryInUse
            Return IsBulletinCategoryInUseAsync(category)
        End Function

        Public Function ReadSmartInfoForMediaItemAsync(mediaId As Integer) As Task(Of ObjectResult(Of SmartInfo.SmartInfoItem)) Implements INewsSr6.ReadSmartInfoForMediaItemAsync
            ' Smart info and station lookups always return Nothing with the message.
            Return Task.FromResult(New ObjectResult(Of SmartInfo.SmartInfoItem)(Nothing, NOT_A_NEWS_DATABASE_CALL))
        End Function

        Public Function ReadSmartInfoForLogItemAsync(logReference As Integer) As Task(Of ObjectResult(Of SmartInfo.SmartInfoItem)) Implements INewsSr6.ReadSmartInfoForLogItemAsync
            Return Task.FromResult(New ObjectResult(Of SmartInfo.SmartInfoItem)(Nothing, NOT_A_NEWS_DATABASE_CALL))
        End Function

        Public Function ReadFirstFeatureCapableStation(stationType As StationInfo.StationTypeEnum, capabilities As GaldeLio.MyriadRemote6.Core.IDatabaseSr.FeatureCapableFlags) As Task(Of ObjectResult(Of StationInfo)) Implements INewsSr6.ReadFirstFeatureCapableStation
            Return Task.FromResult(New ObjectResult(Of StationInfo)(Nothing, NOT_A_NEWS_DATABASE_CALL))
        End Function

    End Class

End Namespace
