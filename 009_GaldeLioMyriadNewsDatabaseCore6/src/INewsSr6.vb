Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadNewsDatabaseCore6.Sources

''' <summary>
''' Every member returns a Task of a result wrapper, so callers must await each call and inspect
''' the returned result object.
''' </summary>
Public Interface INewsSr6
    Function ReadNewsSources(locationId As Integer?, silentMode As Boolean) As Task(Of ObjectResult(Of List(Of NewsSource)))
    Function WriteNewsDatabaseSettings(settings As NewsDatabaseSettings) As Task(Of BooleanResult)

    Function ReadNewsConfigurationFiles() As Task(Of ObjectResult(Of List(Of SourceTemplateInfo)))
    Function DeleteNewsSource(reference As Integer, deleteConfigFile As Boolean, configFile As String) As Task(Of BooleanResult)

    Function WriteNewsSource(source As NewsSource) As Task(Of IntegerResult)
    ''' <summary>
    ''' Start, stop and poll identify a source only by its integer reference, as
    ''' DeleteNewsSource does.
    ''' </summary>
    Function StartNewsSource(reference As Integer) As Task(Of BooleanResult)
    Function StopNewsSource(reference As Integer) As Task(Of BooleanResult)
    Function CheckNewsSourceForStories(reference As Integer) As Task(Of BooleanResult)

    ''' <summary>
    ''' Unlike WriteNewsSource, this also takes the SourceTemplateInfo that
    ''' ReadNewsConfigurationFiles lists.
    ''' </summary>
    Function AddNewsSource(template As SourceTemplateInfo, source As NewsSource) As Task(Of IntegerResult)
    Function ReadNewsSourceConfiguration(template As SourceTemplateInfo) As Task(Of ObjectResult(Of NewsSourceConfiguration))
End Interface
