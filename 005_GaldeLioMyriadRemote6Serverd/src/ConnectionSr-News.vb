Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.News.Enums
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadRemote6.Core.News
Imports Microsoft.AspNet.SignalR
Imports Newtonsoft.Json.Linq

Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.DSP
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadDatabaseCore6.News.Stories.Segments
Imports GaldeLio.MyriadDatabaseCore6.News.Themes
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources

Partial Public Class ConnectionSr
	Inherits Hub(Of ICallbackSr)
	Implements IVoiceTracksSr,
		Global.GaldeLio.MyriadPlayoutCore6.ICredentialsSr,
		Global.GaldeLio.MyriadRemote6.Core.IDatabaseSr,
		IFavouritesSr,
		INewsSr,
		INewsSr6,
		IOcpSr,
		IPlayHistorySr,
		Global.GaldeLio.MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager,
		IReportsSr,
		IAnalysisSr,
		ISessionSr,
		Global.GaldeLio.MyriadPlayoutCore6.IStationSr,
		Global.GaldeLio.MyriadRemote6.Core.MyriadTasks.ITasksSr,
		IConnectionSr,
		Global.GaldeLio.MyriadPlayoutCore6.Connections.RES.IDirectorySr,
		IImporterGroupsSr,
		Global.GaldeLio.MyriadPlayoutCore6.Connections.RES.ILogSr,
		Global.GaldeLio.MyriadPlayoutCore6.Connections.RES.IMediaSr,
		Global.GaldeLio.MyriadPlayoutCore6.Connections.RES.IScheduleSr,
		ISecuritySr


#Region "INewsSr"

	''' <summary>
	''' Reports Unconnected with an explanatory message when the server settings turn news database
	''' use off, or when the caller's connection has no news database open, and Connected otherwise.
	''' Any exception, including a failed session lookup, is logged and sent back as Unconnected
	''' carrying the exception, so the client always gets a result object rather than a hub error.
	''' </summary>
	Public Function GetNewsDatabaseCompatibilityLevel() As EnumResult(Of INewsSr.NewsDatabaseCompatibilityLevelEnum) Implements INewsSr.GetNewsDatabaseCompatibilityLevel
		Const DebugThisRoutine As DebugMode = DebugMode.Enabled
		___BRDebug.EnterMethod2(DebugThisRoutine)
		' This check sits outside the Try, so the early return makes its own ExitMethod2 call; the
		' Finally below only covers returns from inside the Try.
		If (Not My.Application.RemoteEditServerSettings.UseNewsDatabase) Then
			___BRDebug.ExitMethod2(DebugThisRoutine, "News database access disabled")
			Return New EnumResult(Of INewsSr.NewsDatabaseCompatibilityLevelEnum)(INewsSr.NewsDatabaseCompatibilityLevelEnum.Unconnected, PlayoutStringResources.RESNotConfiguredToUseMyriadNewsDatabaseText)

		End If

		Try
			' The SignalR connection id is the key for finding this client's RemoteConnection, and
			' the received date is updated on every call before any other check.
			Dim ConnectionToUse As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			ConnectionToUse.UpdateMessageReceivedDate()

			If (ConnectionToUse.MyriadNewsDatabase Is Nothing) Then
				Return New EnumResult(Of INewsSr.NewsDatabaseCompatibilityLevelEnum)(INewsSr.NewsDatabaseCompatibilityLevelEnum.Unconnected, PlayoutStringResources.NoNewsDatabaseOpenText)
			End If

			Return New EnumResult(Of INewsSr.NewsDatabaseCompatibilityLevelEnum)(INewsSr.NewsDatabaseCompatibilityLevelEnum.Connected)

		Catch e As Exception
			___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, e, True, False)
			Return New EnumResult(Of INewsSr.NewsDatabaseCompatibilityLevelEnum)(INewsSr.NewsDatabaseCompatibilityLevelEnum.Unconnected, e)

		Finally
			___BRDebug.ExitMethod2(DebugThisRoutine)
		End Try
	End Function


	''' <summary>
	''' Delegates story creation to the caller's open news database. MyriadNewsDatabase is not
	''' checked for Nothing here, so if none is open the member access throws and the Catch returns
	''' that exception inside the result.
	''' </summary>
	Public Function GetNewNewsStory() As ObjectResult(Of Story) Implements INewsSr.GetNewNewsStory
		Const DebugThisRoutine As DebugMode = DebugMode.Enabled
		___BRDebug.EnterMethod2(DebugThisRoutine)

		Try
			Dim ConnectionToUse As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			ConnectionToUse.UpdateMessageReceivedDate()

			Return ConnectionToUse.MyriadNewsDatabase.GetNewStory()

		Catch e As Exception
			___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, e, True, False)
			Return New ObjectResult(Of Story)(e)

		Finally
			___BRDebug.ExitMethod2(DebugThisRoutine)
		End Try
	End Function

	''' <summary>
	''' Uses the global hub context rather than the current call's Clients, so it works from any
	''' thread. It pushes the change to every client in the "News" group.
	''' </summary>
	Private Sub TriggerNewsCallback(reference As Long, itemType As NewsItemTypeEnum, changeType As ICallbackSr.NewsItemChangeTypeEnum, item As NewsItemBase)
		Try
			Dim HubContext = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()
			' With no hub context there is nobody to notify, so it returns quietly.
			If HubContext Is Nothing Then Return

			' Failures here are swallowed so that a broken notification never undoes or fails the
			' news change that caused it.
			HubContext.Clients.Group("News").NewsItemChangeNotification(reference, itemType, changeType, item)
		Catch e As Exception
			' Ignore problems triggering a callback
		End Try
	End Sub
#End Region

#Region "Existing templates"

	''' <summary>
	''' Works in place through ByRef. Empty or whitespace-only text becomes Nothing, and any other
	''' text is left unchanged.
	''' </summary>
	Private Sub NullifyStringField(ByRef field As String)
		If (String.IsNullOrWhiteSpace(field)) Then
			field = Nothing
		End If
	End Sub

	''' <summary>
	''' Seeds the result with the passed default name, file and location type, then overwrites these
	''' from the XML where values exist. It returns Nothing only when the file loads but has no
	''' newsSource element. If loading or reading throws, the seeded info is returned as it stands
	''' at that point.
	''' </summary>
	Public Function GetTemplateInfoFromFile(file As String, defaultName As String, locationType As NewsTemplateLocationTypeEnum) As SourceTemplateInfo Implements INewsSr.GetTemplateInfoFromFile
		Dim NewTemplateInfo As New SourceTemplateInfo(defaultName, file, locationType)

		' File expected to be a valid XML specifying the template
		Try
			Dim XmlDoc As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Load(file)

			If (XmlDoc.Descendants(System.Xml.Linq.XName.Get("newsSource", "")).FirstOrDefault() Is Nothing) Then
				Return Nothing

			End If

			' Each field takes the first matching element found anywhere under configuration, and
			' the Value of that element replaces the field.
			Dim Decendant = XmlDoc.Element("newsSource").Descendants(System.Xml.Linq.XName.Get("configuration", "")).Descendants(XName.Get("name", "")).FirstOrDefault()
			If (Decendant IsNot Nothing) Then
				NewTemplateInfo.Name = Decendant.Value
			End If

			Decendant = XmlDoc.Element("newsSource").Descendants(System.Xml.Linq.XName.Get("configuration", "")).Descendants(XName.Get("textConfigurationType", "")).FirstOrDefault()
			If (Decendant IsNot Nothing) Then
				NewTemplateInfo.TextSource = Decendant.Value
			End If

			Decendant = XmlDoc.Element("newsSource").Descendants(System.Xml.Linq.XName.Get("configuration", "")).Descendants(XName.Get("audioConfigurationType", "")).FirstOrDefault()
			If (Decendant IsNot Nothing) Then
				NewTemplateInfo.AudioSource = Decendant.Value
			End If

			' The file name is the last fallback. For example, "Templates\Weather.xml" with no
			' usable name ends up named "Weather". This step only runs when nothing above has
			' thrown.
			If (String.IsNullOrWhiteSpace(NewTemplateInfo.Name)) Then
				NewTemplateInfo.Name = IO.Path.GetFileNameWithoutExtension(file)
			End If
		Catch e As Exception
			' Don't care if this fails - just need to read values
		End Try

		Return NewTemplateInfo
	End Function

#End Region

End Class
