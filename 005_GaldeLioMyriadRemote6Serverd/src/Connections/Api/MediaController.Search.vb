Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6.Media
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadDatabaseCore6.MyriadMedia

Namespace Connections.Api
Partial Public Class MediaController
    Inherits ApiController

#Region "GET"

#Region "SEARCH"

    ''' <summary>Searches media using search parameters.</summary>
    ''' <param name="stationId">Station Id defining the database to search.</param>
    ''' <param name="attributesStationId">Station Id containing attributes to search by, if not provided <paramref name="stationId"/> is used.</param>
    ''' <param name="itemType">The item type of item to search for.</param>
    ''' <param name="category">Category attribute id to search by.</param>
    ''' <param name="searchText">Text to search by.</param>
    ''' <param name="returnInfo">Type of information to return for each media item.</param>
    ''' <param name="maxResultCount">The maximum amount of results to return.</param> 
    ''' <param name="endId">Id of the last item, a range search is peformed between this and <paramref name="startId"/>.</param>
    ''' <param name="endYear">Year of the last item, a range search is peformed between this and <paramref name="startYear"/>.</param>
    ''' <param name="startId">Id of the first item, a range search is peformed between this and <paramref name="endId"/>.</param>
    ''' <param name="startYear">Year of the first item, a range search is peformed between this and <paramref name="endYear"/>.</param>
    ''' <param name="bypassDateHourRestrictions">
    ''' Whether to allow searches that use a year/hour/minute not normally allowed as per
    ''' <see cref="MyriadSettings.MediaItemDateRestrictions"/> and <see cref="MyriadSettings.MediaItemTimeRestrictions"/>.
    ''' </param>
    ''' <param name="returnExtraInfo">A combination of <see cref="MediaItemExtraInfoEnum"/> flags to return more information.</param>
    ''' <returns>Media data and a flag to indicate if an upper limit was applied to the number of results.</returns>
    ''' <remarks>Corresponds to the media search page.</remarks>
    ''' <example>GET api/media/search?stationid=1234&itemType=4&category=14142&maxResults=1000&startYear=2006&endYear=2007</example>
    <HttpGet>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
    Public Async Function Search(Optional stationId As Integer? = Nothing, Optional attributesStationId As Integer? = Nothing,
                                 Optional itemType As MediaItemTypes? = Nothing, Optional category As Integer? = Nothing,
                                 Optional startYear As Integer? = Nothing, Optional endYear As Integer? = Nothing,
                                 Optional startId As Integer? = Nothing, Optional endId As Integer? = Nothing,
                                 Optional bypassDateHourRestrictions As Boolean = False,
                                 Optional searchText As String = Nothing,
                                 Optional returnInfo As MediaItemAdditionalInfoEnum = MediaItemAdditionalInfoEnum.None,
                                 Optional returnExtraInfo As MediaItemExtraInfoEnum = MediaItemExtraInfoEnum.None,
                                 Optional maxResultCount As Integer? = Nothing) As Task(Of IMedia.SearchMediaResults)

        ' The counter is incremented before any validation, so requests later rejected with 400
        ' are counted too.
        SharedInstance.sharedmetrics.incrementcountervalue("RESTCount", "Search")
        ' build the query
        Dim q As New SearchMediaParams With {.AdvancedMode = False}
        q.SearchOtherInfo = True

        ' This defaulting must stay ahead of the category check, so a category search that gives
        ' only stationId still has an attributes station and is not rejected.
        If (stationId IsNot Nothing) And (attributesStationId Is Nothing) Then
            attributesStationId = stationId
        End If

        ' get media station from parameters
        If stationId IsNot Nothing Then q.StationId = CType(stationId, Integer)
        If attributesStationId IsNot Nothing Then q.AttributesStationId = CType(attributesStationId, Integer)

        ' limit number of results to prevent massive searches
        Dim serverResultLimit = RemoteEditEngine.Current.InternalMyriadDatabase.DatabaseSettings.Remote.LimitSearchResultsCount
        Dim requestedResultCount = If(maxResultCount, serverResultLimit)
        ' The server limit caps every request when it is above zero. With a limit of 500: no
        ' maxResultCount, 0 or -1 gives 500, 2000 gives 500, and 100 stays 100. With a limit of
        ' zero or less, the requested count passes through unchanged, and an omitted count becomes
        ' that limit value.
        If serverResultLimit > 0 AndAlso (requestedResultCount <= 0 OrElse requestedResultCount > serverResultLimit) Then
            requestedResultCount = serverResultLimit
        End If
        q.LimitNumberOfResults = requestedResultCount

        ' if type is specified, limit search results to only that type
        If itemType IsNot Nothing Then
            q.ItemType = CType(itemType, MediaItemTypes)
            ' ForceItemTypes holds only the requested type, so results are restricted to that
            ' single type as well as setting ItemType.
            q.ForceItemTypes = New List(Of MediaItemTypes)({itemType.Value})
        End If


        'id search
        If (startId IsNot Nothing) OrElse (endId IsNot Nothing) Then
            ' An ID range needs both ends. Supplying only one is rejected with 400 rather than
            ' treated as an open range.
            If (startId IsNot Nothing) AndAlso (endId IsNot Nothing) Then
                q.OverrideFirstMediaId = CType(startId, Integer)
                q.OverrideLastMediaId = CType(endId, Integer)
            Else
                ' HttpResponseException stops the action here. Web API returns this response as it
                ' stands, with the resource text as its body.
                Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.BadRequest) With {
                                                .Content = New StringContent(My.Resources.GeneralResources.YouMustSpecifyBothStartidEndidText)
                                                })
            End If

        End If

        ' if category is specified but attributes station id or item type is nothing, throw
        ' a bad request, if not apply search by category to attributesStationId
        If category IsNot Nothing Then
            ' A category filter needs both an attributes station (given, or defaulted from
            ' stationId) and an item type. Otherwise the request ends with 400 before any search
            ' runs.
            If (attributesStationId IsNot Nothing) AndAlso (itemType IsNot Nothing) Then
                q.RequiredAttributes.Add(New ItemAttribute(
                                         attributesStationId.Value,
                                         AttributeTypeInfo.AttributesTypeEnum.BelongsToCategory,
                                         0, category.Value))
            Else
                Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.BadRequest) With {
                                                .Content = New StringContent(My.Resources.RemoteResources.MustAlsoSpecifyStationIdAttributesStationIdAndItemTypeText)
                                                })
            End If
        End If

        ' set basic search text if applicable
        If searchText > "" Then q.BasicSearchText = searchText

        ' if one of startYear or endYear are specified, both must be
        If (startYear IsNot Nothing) OrElse (endYear IsNot Nothing) Then
            ' A year range needs both ends. Supplying only one is rejected with 400, and
            ' UseSearchYearRange is set only when both are present.
            If (startYear IsNot Nothing) AndAlso (endYear IsNot Nothing) Then
                q.UseSearchYearRange = True
                q.FirstYear = CType(startYear, Integer)
                q.LastYear = CType(endYear, Integer)
            Else : Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.BadRequest) With {
                                                   .Content = New StringContent(My.Resources.RemoteResources.MustSpecifyStartYearAndEndYearText)
                                                   })
            End If

        End If

        ' When the caller omits the flag it defaults to False, so the date and hour restrictions
        ' stay in force.
        q.BypassDateHourRestrictions = bypassDateHourRestrictions

        q.AdditionalInfo = returnInfo
        q.ExtraInfo = returnExtraInfo

        ' run the search
        Dim xres = Await RemoteEditEngine.Current.InternalMyriadDatabase.Media.SearchMediaAsync(q)

        ' Sanitise media items
        If xres?.Items?.HasItems Then
            ' Every returned item is sanitised before it leaves the controller. The loop is
            ' skipped when the result, its Items or the item list is empty, because a Nothing
            ' condition counts as False.
            For Each mi In xres.Items
                RemoteEditEngine.SanitiseMediaItem(mi, True)
            Next
        End If

        ' return the results
        Return xres
    End Function

#End Region

#End Region

#Region "POST"

    ''' <summary>Performs a QuickSearchMedia query.</summary>
    ''' <param name="stationId">The station Id to search in.</param>
    ''' <param name="params">The parameters specified for the query.</param>
    ''' <example>POST api/media/quicksearch</example>
    <HttpPost>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
    <HttpActionResponseEnumAsString>
    Public Async Function QuickSearch(stationId As Integer, <FromBody> params As QuickSearchMediaParams) As Task(Of QuickSearchResults)
        ' The counter is incremented before the query runs, so failed quick searches are counted
        ' as well.
        SharedInstance.sharedmetrics.incrementcountervalue("RESTCount", "QuickSearch")
        Return Await RemoteEditEngine.Current.InternalMyriadDatabase.Media.QuickSearchMediaAsync(stationId, params)
    End Function

#End Region


End Class


End Namespace
