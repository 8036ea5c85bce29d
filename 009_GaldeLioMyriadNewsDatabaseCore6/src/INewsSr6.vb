' Declares the asynchronous contract for news work: listing, adding, writing, starting, stopping,
' polling and deleting news sources, saving news database settings, and reading stories,
' bulletins, their edit history, image attachments and related look-ups. Every call returns a Task
' wrapping a result object, so callers await it and then inspect the result instead of receiving a
' bare value. Source templates come back from ReadNewsConfigurationFiles as SourceTemplateInfo
' items, the same type that AddNewsSource and ReadNewsSourceConfiguration accept.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadNewsDatabaseCore6.Sources

Public Interface INewsSr6
    Function ReadNewsSources(locationId As Integer?, silentMode As Boolean) As Task(Of ObjectResult(Of List(Of NewsSource)))
    Function WriteNewsDatabaseSettings(settings As NewsDatabaseSettings) As Task(Of BooleanResult)

    Function ReadNewsConfigurationFiles() As Task(Of ObjectResult(Of List(Of SourceTemplateInfo)))
    ''' <summary>
    ''' The flag and the file name travel together, so a caller must supply the config file whenever
    ''' it asks for that file to be deleted too.
    ''' </summary>
    Function DeleteNewsSource(reference As Integer, deleteConfigFile As Boolean, configFile As String) As Task(Of BooleanResult)

    Function WriteNewsSource(source As NewsSource) As Task(Of IntegerResult)
    ''' <summary>
    ''' Start, stop and story checks identify a source by the same integer reference that
    ''' DeleteNewsSource uses.
    ''' </summary>
    Function StartNewsSource(reference As Integer) As Task(Of BooleanResult)
    Function StopNewsSource(reference As Integer) As Task(Of BooleanResult)
    Function CheckNewsSourceForStories(reference As Integer) As Task(Of BooleanResult)

    Function AddNewsSource(template As SourceTemplateInfo, source As NewsSource) As Task(Of IntegerResult)
    Function ReadNewsSourceConfiguration(template As SourceTemplateInfo) As Task(Of ObjectResult(Of NewsSourceConfiguration))

    ''' <summary>
    ''' The news calls of part 005's hub (ConnectionSr) that it implements against this interface:
    ''' stories, bulletins and their edit history, image attachments, category and priority use,
    ''' and the smart info and station look-ups the news editor makes.
    ''' </summary>
    Function SearchNewsStories(params As News.Stories.SearchStoriesParams) As Task(Of INewsDatabase.SearchNewsStoriesResults)
    Function ReadNewsStory(reference As Integer) As Task(Of ObjectResult(Of News.Stories.Story))
    Function ReadNewsStoryEditHistory(storyReference As Integer) As Task(Of ObjectResult(Of List(Of News.EditHistoryItem)))
    ''' <summary>
    ''' Attachments are addressed by the pair of story reference and file name, and the same pair is
    ''' passed to DeleteNewsStoryImageAttachment.
    ''' </summary>
    Function ReadNewsStoryImageAttachmentSr(storyReference As Integer, filename As String) As Task(Of ObjectResult(Of Byte()))
    Function DeleteNewsStoryImageAttachment(storyReference As Integer, filename As String) As Task(Of BooleanResult)
    Function ReadNewsBulletin(reference As Integer) As Task(Of ObjectResult(Of News.Bulletins.Bulletin))
    ''' <summary>
    ''' Bulletin summaries are filtered with the story search parameter type, not a
    ''' bulletin-specific one.
    ''' </summary>
    Function ReadNewsBulletinInfos(params As News.Stories.SearchStoriesParams) As Task(Of ObjectResult(Of List(Of News.Bulletins.BulletinInfo)))
    Function ReadNewsBulletinEditHistory(reference As Integer) As Task(Of ObjectResult(Of List(Of News.EditHistoryItem)))
    Function IsNewsStoryCategoryInUse(category As Integer) As Task(Of BooleanResult)
    Function IsNewsStoryPriorityInUse(priority As Integer) As Task(Of BooleanResult)
    Function IsNewsBulletinCategoryInUse(category As Integer) As Task(Of BooleanResult)
    Function ReadSmartInfoForMediaItemAsync(mediaId As Integer) As Task(Of ObjectResult(Of SmartInfo.SmartInfoItem))
    Function ReadSmartInfoForLogItemAsync(logReference As Integer) As Task(Of ObjectResult(Of SmartInfo.SmartInfoItem))
    ''' <summary>
    ''' Combines a station type with capability flags from IDatabaseSr to pick one station.
    ''' </summary>
    Function ReadFirstFeatureCapableStation(stationType As StationInfo.StationTypeEnum, capabilities As GaldeLio.MyriadRemote6.Core.IDatabaseSr.FeatureCapableFlags) As Task(Of ObjectResult(Of StationInfo))
End Interface
