' Keeps a station's output list, log, now-playing state snapshot and periodic output refresh
' together. Outputs are replaced copy-on-write under a lock, kept sorted by type and index, and
' licence-checked before each add; each add or remove then notifies listeners and recomputes the
' aggregate status. Log messages go to the station's own AppLog and are re-raised through
' LogItemAdded with the station name attached. GetState and RestoreState carry the controller,
' item lists, show details and social status between station instances, and the periodic timer
' stops itself while outputs update so that runs never overlap.
Option Explicit On

Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.Caching
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.DirectorySystem
Imports GaldeLio.MyriadCore6.Helpers
Imports GaldeLio.MyriadCore6.Logging
Imports GaldeLio.MyriadCore6.MediaEngine
Imports GaldeLio.MyriadCore6.NowPlaying
Imports GaldeLio.MyriadCore6.Ocp
Imports GaldeLio.MyriadCore6.Telephony
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.MediaEngine
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadDatabaseCore6.OCP.SocialMedia
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Playout
Imports GaldeLio.MyriadMediaEngineCore6.PlaylistTemplate
Imports GaldeLio.MyriadOCP6d.Formats
Imports GaldeLio.MyriadOCP6d.Outputs
Imports GaldeLio.MyriadOCP6d.Outputs.DAB
Imports Facebook
Imports Prism.Commands
Imports Timer = System.Timers.Timer


Namespace OCP



Partial Public Class OCPStation

	Implements INotifyPropertyChanged

	'Output Handling
	Private ReadOnly _OutputsLock As New Object

	''' <summary>
	''' AssertCanAddOutput runs before the lock, so a rejected output leaves the list untouched and
	''' the exception reaches the caller.
	''' </summary>
	Public Sub AddOutput(newOutput As OcpOutputBase)
		If newOutput Is Nothing Then
			Throw New ArgumentNullException(NameOf(newOutput))
		End If

		AssertCanAddOutput(newOutput)

		SyncLock _OutputsLock
			' A new sorted list replaces _Outputs rather than changing the old one, so code
			' enumerating the previous list is not disturbed. Order is OutputType first, then
			' OutputIndex.
			Dim outputList = _Outputs.ToList
			outputList.Add(newOutput)
			_Outputs = outputList.OrderBy(Function(output) output.OutputType).ThenBy(Function(output) output.OutputIndex).ToList
		End SyncLock

		' Startup failures are swallowed, so the output stays in the list even if StartupOutput
		' throws.
		Try
			newOutput.StartupOutput()
		Catch
		End Try

		NotifyPropertyChanged("Outputs")
		UpdateAggregateStatus()

	End Sub


	Friend Sub AssertCanAddOutput(output As OcpOutputBase)
		AssertCanAddOutput(output.OutputType, output.Settings.BaseOutputType, output.Settings.OutputTypeReference)
	End Sub


	''' <summary>
	''' The licence check decides the first two cases. On Allowed, a second output of the same
	''' OutputType is still refused unless the base type is DAB and the reference starts with "BR"
	''' in any case. For example, adding a second File output throws, while a DAB output with
	''' reference "br2" is let through.
	''' </summary>
	Friend Sub AssertCanAddOutput(outputType As OutputTypeEnum, baseOutputType As OutputTypeEnum, outputTypeReference As String)

		Select Case OcpShared.IsOutputAllowed(IsProMode, GetOutputsSummary(), outputType, baseOutputType, outputTypeReference)
			Case OutputIsAllowedResultEnum.Disallowed
				Throw New Exception(My.Resources.OCPResources.OutputNotSupportedWithOCPStandardContactGaldelioComForInformationOnUpgradingText)
			Case OutputIsAllowedResultEnum.LimitReached
				' Only the number shown in the message: 2 for File outputs, 1 for the rest.
				Dim limit = CType(IIf(outputType = OutputTypeEnum.File, 2, 1), Integer)

				Throw New Exception(String.Format(My.Resources.OCPResources.CanOnlyHaveValueOfThisTypeOfOutputWithStandardLicenseText, limit))
			Case OutputIsAllowedResultEnum.Allowed
				If baseOutputType <> OutputTypeEnum.DAB OrElse Not outputTypeReference.StartsWith("BR", StringComparison.InvariantCultureIgnoreCase) Then
					If Outputs.Where(Function(o) o.OutputType = outputType).Count >= 1 Then
						Throw New Exception(My.Resources.OCPResources.CanOnlyHaveOneOfThisTypeOfOutputWithStandardLicenseText)
					End If
				End If
		End Select


	End Sub

	''' <summary>
	''' Nothing is ignored. ShutdownOutput runs after the output has left the list and outside the
	''' lock. It is still called, and listeners still notified, when the output was not in the list.
	''' </summary>
	Public Sub RemoveOutput(output As OcpOutputBase)
		If output IsNot Nothing Then
			SyncLock _OutputsLock
				Dim outputList = _Outputs.ToList
				outputList.Remove(output)
				_Outputs = outputList
			End SyncLock
			output.ShutdownOutput()
			NotifyPropertyChanged("Outputs")
			UpdateAggregateStatus()
		End If
	End Sub

End Class

Partial Public Class OCPStation

	''' <summary>
	''' Pairs an artist id with that artist's external info entries.
	''' </summary>
	Private Class ArtistInfoCacheItem
		Public ArtistId As Integer
		Public ExternalInfo As List(Of ArtistExternalInfo)
	End Class

	''' <summary>
	''' MemoryCache.Default is one cache for the whole process, so every station shares it.
	''' GetArtistInfoKeyCacheKey builds the keys.
	''' </summary>
	Public Shared ReadOnly Property Cache As MemoryCache = MemoryCache.Default

	Public Sub New(myriadDatabase As MyriadDatabase, stationId As Integer, proMode As Boolean)
		_MyriadDatabase = myriadDatabase
		_StationId = stationId

		'making sure the enum types are loaded before we decide to parse one, this avoids an otherwise random If the app is not yet initialised problem
		Dim outputTypeValues = System.Enum.GetValues(GetType(OutputTypeEnum))

		_CurrentItem = New OcpLogItem
		_IsProMode = proMode
		' Pro mode decides how many previous and next slots the station keeps. It is set before
		' the two reset calls.
		NumberPrevNext = If(_IsProMode, OCPPRO_NUMBER_PREV_NEXT, OCP_NUMBER_PREV_NEXT)
		ResetNextItems()
		ResetPreviousItems()

	End Sub

#Region "Logging"
	Private _Logging As New AppLog

	Public Property Logging As AppLog
		Get
			Return _Logging
		End Get
		Set(value As AppLog)
			' Notifies only when the new log differs by Equals from the current one, or when none
			' was set.
			If _Logging Is Nothing OrElse Not _Logging.Equals(value) Then
				_Logging = value
				NotifyPropertyChanged(NameOf(Logging))
			End If
		End Set
	End Property

	Public Sub SetupLoggingViewModel()
		' Builds a new view model only when a log exists and the current view model does not wrap
		' that same log instance. Call it again after replacing Logging.
		If _Logging IsNot Nothing AndAlso (LoggingViewModel?.AppLog IsNot _Logging) Then
			LoggingViewModel = New AppLogViewModel(_Logging)
		End If
	End Sub


	Public Property LoggingViewModel As AppLogViewModel
		Get
			Return _LoggingViewModel
		End Get
		Set(value As AppLogViewModel)
			If _LoggingViewModel Is Nothing OrElse Not _LoggingViewModel.Equals(value) Then
				_LoggingViewModel = value
				NotifyPropertyChanged(NameOf(LoggingViewModel))
			End If
		End Set
	End Property


	''' <summary>
	''' Two entries are made. The station's own log gets the bare message with an empty source name.
	''' The event gets the station name as source and "Name: message" as text, plus the writeToFile
	''' flag for handlers.
	''' </summary>
	Private Sub AddToLog(message As String, writeToFile As Boolean)
		Dim logItem As AppLogItemStruct
		___BRDebug.Append($"{NameOf(OCPStation)} ({StationInfo.StationName}).AddToLog: '{message}'", DebugMode.Normal, DebugIndent.None)

		logItem = New AppLogItemStruct(AppLogItemStruct.SourceTypeEnum.SourceOcp, "", message)
		Logging.Add(logItem)
		logItem = New AppLogItemStruct(AppLogItemStruct.SourceTypeEnum.SourceOcp, StationInfo.StationName, $"{StationInfo.StationName}: {message}")
		RaiseEvent LogItemAdded(Me, logItem, writeToFile)
	End Sub


	Public Event LogItemAdded As LogItemAddedEventHandler

#End Region

	''' <summary>
	''' Any failure in the lookup is logged, and the element name itself is returned in place of a
	''' value.
	''' </summary>
	Public Function GetSpecialElementByName(elementname As String) As String
		___BRDebug.EnterMethod2(DebugMode.Detail, $"elementName: {If(elementname, "")}")
		Try
			Return OcpSpecial.GetSpecialElementByName(Me, elementname)
		Catch ex As Exception
			___BRDebug.AppendException2(ex)
			Return elementname
		Finally
			___BRDebug.ExitMethod2(DebugMode.Detail, "")
		End Try

	End Function


	Public Function GetSocialMediaText(SocialMessage As String) As String

		' A leading "####" marker is dropped before tags are expanded.
		If Left(SocialMessage, 4) = "####" Then
			SocialMessage = Mid(SocialMessage, 5)
		End If
		Dim InString As Integer
		Dim SocialData As String
		Dim DoneTags As New List(Of String)
		Dim Special As String
		Dim io As Long

		' Each "<name>" is replaced by the decoded contents of that file in the Social folder. For
		' example, "Now <np.txt>!" becomes "Now " & contents & "!". The search restarts from the
		' beginning, so a "<" in the inserted text is expanded too. An empty "<>" is left as it
		' is, and the search goes on after it.
		InString = InStr(SocialMessage, "<")
		Do Until InString = 0
			Special = ParseLine(SocialMessage, InString + 1, ">", io, True, True)
			' When ParseLine reports no closing ">", expansion stops and the rest of the text is
			' left as it is.
			If io <= 0 Then
				Exit Do
			End If
			If Special > "" AndAlso io > 0 Then
				' File.ReadAllText throws on a missing file, and that exception reaches the
				' caller. One DoneTags list is shared by every file decoded in this call.
				SocialData = File.ReadAllText(Path.Combine(_MyriadDatabase.FileLocations.Social, Special))
				If SocialData > "" Then
					SocialData = OcpTagDecoder.OcpProcessString(SocialData, Me, "", DoneTags, OcpStringEncodingEnum.None)
				End If
				SocialMessage = Left(SocialMessage, InString - 1) & SocialData & Mid(SocialMessage, io + 1)
			End If
			InString = InStr(If(Special > "", 1, CInt(io) + 1), SocialMessage, "<")
		Loop

		Return SocialMessage

	End Function


	''' <summary>
	''' When the item's media id is positive and the database holds that record with a non-negative
	''' length, MediaItem is rebuilt from the stored XML. Afterwards a non-null item always has a
	''' MediaItem.
	''' </summary>
	Public Sub SetOcpMediaItemIntoOcpLogItem(ByRef item As OcpLogItem)

		If item IsNot Nothing Then
			If item.MediaItem IsNot Nothing AndAlso item.MediaItem.MediaId > 0 AndAlso _MyriadDatabase IsNot Nothing Then
				Dim mi = _MyriadDatabase.Media.ReadItem(item.MediaItem.MediaId, StationId)
				If mi IsNot Nothing AndAlso mi.TotalLength >= TimeSpan.Zero Then
					item.MediaItem = New OcpMediaItem
					item.MediaItem.SetXml(mi.Xml)
				End If
			End If

			If item.MediaItem Is Nothing Then
				item.MediaItem = New OcpMediaItem
			End If
		End If
	End Sub

	''' <summary>
	''' Counterpart of RestoreState; it holds the station's item collections and social status as
	''' they are at this moment.
	''' </summary>
	Public Function GetState() As OcpStationState

		Return New OcpStationState With {
				.Controller = _Controller,
				.PreviousItems = _PrevItems,
				.CurrentItem = _CurrentItem,
				.NextItems = _NextItems,
				.ShowInfo = _ShowInfo,
				.ShowPresenters = _ShowPresenters,
				.ApplicationUser = Me.ApplicationUser,
				.FacebookStatus = Me.FacebookStatus,
				.LastFacebookPost = Me.LastFacebookPost,
				.BlueskyStatus = Me.BlueskyStatus,
				.LastBlueskyPost = Me.LastBlueskyPost
				}

	End Function

	''' <summary>
	''' Only keys the station already has are overwritten. Keys in the state that the station lacks
	''' are ignored, and station keys missing from the state keep their current items.
	''' </summary>
	Public Sub RestoreState(state As OcpStationState)

		Controller = state.Controller

		For Each kv In _PrevItems
			If state.PreviousItems.ContainsKey(kv.Key) Then
				_PrevItems(kv.Key) = state.PreviousItems(kv.Key)
			End If
		Next

		For Each kv In _NextItems
			If state.NextItems.ContainsKey(kv.Key) Then
				_NextItems(kv.Key) = state.NextItems(kv.Key)
			End If
		Next

		_CurrentItem = state.CurrentItem
		' The field is set directly, so change notices for the current item and the first previous
		' and next items are raised by hand.
		NotifyPropertyChanged(NameOf(CurrentItem))
		NotifyPropertyChanged(NameOf(FirstPreviousItem))
		NotifyPropertyChanged(NameOf(FirstNextItem))
		ShowPresenters = state.ShowPresenters
		ShowInfo = state.ShowInfo
		ApplicationUser = state.ApplicationUser
		LastFacebookPost = state.LastFacebookPost
		FacebookStatus = state.FacebookStatus
		LastBlueskyPost = state.LastBlueskyPost
		BlueskyStatus = state.BlueskyStatus
		' UpdateItems runs last, once every field has been restored.
		UpdateItems()

	End Sub

	Private Shared Function GetArtistInfoKeyCacheKey(artistId As Integer) As String
		' Invariant formatting gives each artist the same key whatever the current culture.
		Return ARTIST_CACHE_KEY_PREFIX & artistId.ToInvariantString()
	End Function

	''' <summary>
	''' Records a telemetry event with the output count. Task.Yield hands control back before the
	''' forced update of all outputs.
	''' </summary>
	Private Async Sub ExecuteForceUpdateAsync()
		Dim properties As New Dictionary(Of String, String) From {{"OutputCount", CStr(Outputs.Count)}}
		_ObjectWatcher.TrackEvent("ForceUpdate", properties, Nothing)
		Await Task.Yield()
		Await UpdateOutputsAsync(ForceUpdateModeEnum.All)
	End Sub

	''' <summary>
	''' When Settings is Nothing, returns before touching the timer. Otherwise the timer is stopped
	''' for the update so elapses cannot overlap. During a bulk change it restarts at once and tries
	''' again on the next interval.
	''' </summary>
	Private Async Sub _PeriodicTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles _PeriodicTimer.Elapsed
		If Settings Is Nothing Then
			Return
		End If

		_PeriodicTimer?.Stop()

		If IsBulkChangeActive Then
			_PeriodicTimer?.Start()
			Return
		End If

		If Settings.IsEnabled Then
			Try
				Await UpdateOutputsAsync(ForceUpdateModeEnum.None)
			Catch ex As Exception
				___BRDebug.AppendException2(ex)
				' Update errors are logged and written to file, and the timer is restarted after
				' them as after a successful run.
				AddToLog(String.Format(My.Resources.OCPResources.ProblemUpdatingOutputsValueText, ex.Message), True)
			End Try
		End If

		_PeriodicTimer?.Start()
	End Sub

End Class

End Namespace
