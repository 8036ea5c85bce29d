' Exposes favourites over an authorised HTTP API: read endpoints return the current set, a list of
' sets of one type, or a full set loaded by title, and write-permission endpoints play or cue one
' favourite. Each action reads the application-wide favourites model and answers with a result
' wrapper holding either a value or an error text. Request counters live on one static instance
' built with the flag constructor, because per-request controllers come from the parameterless
' constructor and never get metrics. Play and cue first look for the item in the current set, then
' fall back to reading the media item from the database.
Imports System.Net.Http
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadPlayout6d.My.Resources
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports Owin

Namespace Connections.Api
Public Class FavouritesController
	Inherits ApiController
	''' <summary>
	''' Built once with the flag set, so it is the only instance here whose SharedMetrics is filled;
	''' every counter call goes through it.
	''' </summary>
	Private Shared ReadOnly SharedInstance As New FavouritesController(True)
	''' <summary>
	''' Left Nothing on per-request instances, so actions must use SharedInstance.SharedMetrics
	''' rather than their own field.
	''' </summary>
	Friend SharedMetrics As ObjectWatcher

	' Constructors ---------------------------------------------------------------------------------------------------------------------------

	' This needs to exist to allow the mapper to instance an instance
	Public Sub New()
	End Sub

	''' <summary>
	''' Only a True flag creates the watcher; passing False gives an instance like the parameterless
	''' one.
	''' </summary>
	Public Sub New(isSharedInstance As Boolean)
		If isSharedInstance Then
			SharedMetrics = New ObjectWatcher(Me, True, True)
		End If
	End Sub

	' Public Methods -------------------------------------------------------------------------------------------------------------------------

	<HttpGet, Authorize, AuthorizeByApiKey(NeedsWritePermission:=False)>
	Public Function GetCurrentSet() As ObjectResult(Of FavouritesSet)
		Const traceMode As DebugMode = DebugMode.Verbose
		___BRDebug.EnterMethod2(traceMode, "")
		SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "GetCurrentSet")

		___BRDebug.ExitMethod2(traceMode, "")
		' The null-conditionals make a missing application or favourites model return a wrapper
		' around Nothing instead of throwing.
		Return New ObjectResult(Of FavouritesSet)(My.Application?.Favourites?.CurrentSet)
	End Function

	<HttpGet, Authorize, AuthorizeByApiKey(NeedsWritePermission:=False)>
	Public Function GetSetsList(setsType As DbCoreShared.FavouritesTypeEnum) As ObjectResult(Of FavouritesSetList)
		Const traceMode As DebugMode = DebugMode.Verbose
		___BRDebug.EnterMethod2(traceMode, "")

		SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "GetSetsList")
		' The enum name goes into the key, so a PersonalSets request bumps both "GetSetsList" and
		' "GetSetsList.PersonalSets".
		SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", $"GetSetsList.{setsType}")
		If My.Application.Favourites Is Nothing Then
			___BRDebug.ExitMethod2(traceMode, "no Favourites model")
			Return New ObjectResult(Of FavouritesSetList)(Nothing, FavouritesResources.FavouritesAreNotAvailableText)
		End If
		Dim model As FavouritesModel = My.Application.Favourites
		Select Case setsType
			Case DbCoreShared.FavouritesTypeEnum.PersonalSets
				___BRDebug.ExitMethod2(traceMode, $"Returning Personal Sets")
				Return New ObjectResult(Of FavouritesSetList)(model.PersonalSets)
			Case DbCoreShared.FavouritesTypeEnum.SharedSets
				___BRDebug.ExitMethod2(traceMode, $"Returning Shared Sets")
				Return New ObjectResult(Of FavouritesSetList)(model.SharedSets)
			' NetworkSets is passed through even when Nothing, whereas GetSet checks for that case
			' and returns an error text.
			Case DbCoreShared.FavouritesTypeEnum.NetworkSets
				___BRDebug.ExitMethod2(traceMode, $"Returning Network Sets")
				Return New ObjectResult(Of FavouritesSetList)(model.NetworkSets)
			Case Else
				___BRDebug.ExitMethod2(traceMode, "Unknown Set Type")
				Return New ObjectResult(Of FavouritesSetList)(Nothing, PlayoutStringResources.UnknownSetTypeErrorText)
		End Select
	End Function
	<HttpGet, Authorize, AuthorizeByApiKey(NeedsWritePermission:=False)>
	Public Async Function GetSet(setsType As DbCoreShared.FavouritesTypeEnum, title As String) As Task(Of ObjectResult(Of FavouritesSet))
		Const traceMode As DebugMode = DebugMode.Verbose
		___BRDebug.EnterMethod2(traceMode, "")

		SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "GetSet")
		SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", $"GetSet.{setsType}")
		If My.Application.Favourites Is Nothing Then
			___BRDebug.ExitMethod2(traceMode, "no Favourites model")
			Return New ObjectResult(Of FavouritesSet)(Nothing, FavouritesResources.FavouritesAreNotAvailableText)
		End If
		Dim model As FavouritesModel = My.Application.Favourites
		Dim lightSet As FavouritesSetListItem
		Select Case setsType
			Case DbCoreShared.FavouritesTypeEnum.PersonalSets
				' Titles match ignoring case with invariant culture, and when titles repeat the
				' first one in list order wins.
				lightSet = model.PersonalSets.Items.FirstOrDefault(Function(s) s.Title.Equals(title, StringComparison.InvariantCultureIgnoreCase))
			Case DbCoreShared.FavouritesTypeEnum.SharedSets
				lightSet = model.SharedSets.Items.FirstOrDefault(Function(s) s.Title.Equals(title, StringComparison.InvariantCultureIgnoreCase))
			Case DbCoreShared.FavouritesTypeEnum.NetworkSets
				' Only network sets are checked for Nothing; personal and shared lists are assumed
				' to exist on the model.
				If model.NetworkSets Is Nothing Then
					___BRDebug.ExitMethod2(traceMode, "No Network Sets")
					Return New ObjectResult(Of FavouritesSet)(Nothing, GeneralResources.NoNetworkSetsText)
				End If
				lightSet = model.NetworkSets.Items.FirstOrDefault(Function(s) s.Title.Equals(title, StringComparison.InvariantCultureIgnoreCase))
			Case Else
				___BRDebug.ExitMethod2(traceMode, "Unknown Set Type")
				Return New ObjectResult(Of FavouritesSet)(Nothing, GeneralResources.UnknownSetTypeText)
		End Select
		' An unknown title returns Nothing itself rather than a wrapper with an error text.
		If lightSet Is Nothing Then
			Return Nothing
		End If
		' The list entry only supplies the file name, so a full set is built for the model's
		' database and station and filled from that file.
		Dim [set] As New FavouritesSet(setsType, model.MyriadDatabase, model.StationId)
		Dim loaded As BooleanResult = Await [set].LoadFromFileAsync(lightSet.Filename)
		' A Nothing load result makes this test false, so the unloaded set is still returned.
		If loaded?.Result = False Then
			___BRDebug.ExitMethod2(traceMode, $"Favourites Set '{title}' could not be loaded")
			' The failed BooleanResult is passed as ResultBase so its error details carry into the
			' returned wrapper.
			Return New ObjectResult(Of FavouritesSet)(DirectCast(loaded, ResultBase))
		End If
		___BRDebug.ExitMethod2(traceMode, "Returning  Sets")
		Return New ObjectResult(Of FavouritesSet)([set])
	End Function
	<HttpGet, Authorize, AuthorizeByApiKey(NeedsWritePermission:=True)>
	Public Async Function PlayItem(favouriteIndex As Integer, mediaId As Integer,
																 playMode As FavouritesPreferences.PlayModeEnum) As Task(Of IntegerResult)

		Const traceMode As DebugMode = DebugMode.Verbose
		___BRDebug.EnterMethod2(traceMode, "")

		If My.Application.Favourites Is Nothing Then
			___BRDebug.ExitMethod2(traceMode, "no Favourites model")
			Return New IntegerResult(0, FavouritesResources.FavouritesAreNotAvailableText)
		End If
		Dim model As FavouritesModel = My.Application.Favourites
		Dim item As FavouriteItemViewModel
		' Without a current set, the item can only come from the database read below.
		If model.CurrentSet IsNot Nothing Then
			' A positive favouriteIndex takes priority; mediaId is used to search only when the
			' index is zero or negative.
			If favouriteIndex > 0 Then
				item = model.CurrentSet.FavouritesList.FirstOrDefault(Function(i) i.FavouriteIndex = favouriteIndex)
			ElseIf mediaId > 0 Then
				item = model.CurrentSet.FavouritesList.FirstOrDefault(Function(i) i.MediaId = mediaId)
			End If
			' A nonzero mediaId must agree with the found slot: index 3 with mediaId 42 where slot
			' 3 holds media 17 drops the slot and reads media 42 from the database, while mediaId
			' 0 accepts the slot as it is.
			If item IsNot Nothing AndAlso mediaId <> 0 AndAlso item.MediaId <> mediaId Then
				item = Nothing
			End If
		End If
		If item Is Nothing Then
			Dim mediaItem = model.MyriadDatabase.Media.ReadItem(mediaId, True)
			If mediaItem Is Nothing Then
				___BRDebug.ExitMethod2(traceMode, "mediaItem not found")
				Return New IntegerResult(0, DatabaseResources.MediaItemNotFoundText)
			End If
			' A fallback item keeps the requested index but has no slot data, only the media item
			' read above.
			item = New FavouriteItemViewModel(favouriteIndex, Nothing, mediaItem)
		End If

		Dim mediaPlayer As MediaPlayerBase = Await model.PlayFavouriteAsync(item, playMode, True)
		If mediaPlayer Is Nothing Then
			___BRDebug.ExitMethod2(traceMode, "failed to play")
			Return New IntegerResult(0, PlayoutStringResources.FailedToPlayInPlayerText)
		End If

		___BRDebug.ExitMethod2(traceMode, "played in " & mediaPlayer.Reference)
		' Success returns the player's Reference; every failure path returns 0 together with an
		' error text.
		Return New IntegerResult(mediaPlayer.Reference)
	End Function

	<HttpGet, Authorize, AuthorizeByApiKey(NeedsWritePermission:=True)>
	Public Async Function CueItem(favouriteIndex As Integer, mediaId As Integer,
																playMode As FavouritesPreferences.PlayModeEnum) As Task(Of IntegerResult)

		Const traceMode As DebugMode = DebugMode.Verbose
		___BRDebug.EnterMethod2(traceMode, "")

		' Unlike PlayItem, cueing is counted, both overall and under the play mode's name.
		SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "CueItem")
		SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", $"CueItem.{playMode}")

		If My.Application.Favourites Is Nothing Then
			___BRDebug.ExitMethod2(traceMode, "no Favourites model")
			Return New IntegerResult(0, FavouritesResources.FavouritesAreNotAvailableText)
		End If
		Dim model As FavouritesModel = My.Application.Favourites
		Dim item As FavouriteItemViewModel
		If model.CurrentSet IsNot Nothing Then
			If favouriteIndex > 0 Then
				item = model.CurrentSet.FavouritesList.FirstOrDefault(Function(i) i.FavouriteIndex = favouriteIndex)
			ElseIf mediaId > 0 Then
				item = model.CurrentSet.FavouritesList.FirstOrDefault(Function(i) i.MediaId = mediaId)
			End If
			If item IsNot Nothing AndAlso mediaId <> 0 AndAlso item.MediaId <> mediaId Then
				item = Nothing
			End If
		End If
		If item Is Nothing Then
			' The fallback read goes through the application's database, whereas PlayItem reads
			' through the model's database.
			Dim mediaItem = My.Application.MyriadDatabase.Media.ReadItem(mediaId, True)
			If mediaItem Is Nothing Then
				___BRDebug.ExitMethod2(traceMode, "mediaItem not found")
				Return New IntegerResult(0, PlayoutStringResources.MediaitemNotFoundText)
			End If
			item = New FavouriteItemViewModel(favouriteIndex, Nothing, mediaItem)
		End If

		' The same item resolution as PlayItem feeds the cue call, and a Nothing player means the
		' cue failed.
		Dim mediaPlayer As MediaPlayerBase = Await model.CueFavouriteAsync(item, playMode, True)
		If mediaPlayer Is Nothing Then
			___BRDebug.ExitMethod2(traceMode, "failed to Cue")
			Return New IntegerResult(0, PlayoutStringResources.FailedToCueText)
		End If

		___BRDebug.ExitMethod2(traceMode, "played in " & mediaPlayer.Reference)
		Return New IntegerResult(mediaPlayer.Reference)
	End Function

End Class
End Namespace
