Imports GaldeLio.Common6.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Common6.UI.General6
Imports GaldeLio.Directory6
Imports GaldeLio.Licensing6.Licensing6
Imports GaldeLio.Licensing6.UI
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadPlayout6d.My.Resources
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Extensions_MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.WpfMediaEngine6
Imports GaldeLio.MyriadPlayout6d.Connections
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports Common6.MyriadCore6
Imports System.Drawing
Imports System.Windows
Imports Timer = System.Timers.Timer
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Extensions_Common6
Imports GaldeLio.Licensing6
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo
Imports SystemIcons = System.Drawing.SystemIcons
Imports GaldeLio.Multimedia6

Partial Public Class Application
	Inherits System.Windows.Application
	Implements IAppCallback, System.ComponentModel.INotifyPropertyChanged

#Region "Storage (need to clear in MyApplicationDetails.Closing)"

	''' <summary>
	''' When True, MediaItemRecorded adds SuppressOverwriteMessage to its write flags.
	''' </summary>
	Friend SuppressApplicationMessageBoxes As Boolean


	''' <summary>
	''' Update the <see cref="Licensing6.LicenseManager.SharedLicenseApplicationData"/> property to
	''' include any information that the license definitely needs.
	''' </summary>
	''' <remarks>
	''' Other licensed applications may have other information that needs to be fed to
	''' <see cref="Licensing6.LicenseManager.SharedLicenseApplicationData"/>.
	''' </remarks>
	<NotLocalizable>
	Friend Sub UpdateLicenseManagerAppData()
		Dim appData As String = ""
		Try
			' This builds a string such as "v<version>; Database:'Name'; Station:'Name';". The
			' database and station parts are left out when those aren't available.
			appData &= $"v{GetApplicationVersionString()};"
			If MyriadDatabase IsNot Nothing Then appData &= $" Database:'{MyriadDatabase.DatabaseName}';"

			If ActiveStations.Any() Then appData &= $" Station:'{ActiveStations.FirstOrDefault().Value.StationInfo.StationName}';"

			' This assignment comes last, so an exception in any step above leaves
			' SharedLicenseApplicationData as it was.
			Licensing6.LicenseManager.SharedLicenseApplicationData = appData.Trim()
		Catch ex As Exception
			' If this fails, it can't really hurt anything...
		End Try
	End Sub

	''' <summary>
	''' Keep a master record of what this installation can and can't do.
	''' </summary>
	Friend ReadOnly Property AllowedFeatures As AllowedFeaturesClass
		Get
			Return _AllowedFeatures
		End Get
	End Property
	''' <summary>
	''' Keep a master record of what this installation can and can't do.
	''' </summary>
	Private _AllowedFeatures As AllowedFeaturesClass


	''' <summary>
	''' The database used for running the playout system.
	''' </summary>
	''' <remarks>This is a WPF converted version of <see cref="Core.My.MyApplication.MyriadDatabase"/>, with appropriate cast extensions.</remarks>
	Private WithEvents _MyriadDatabase As MyriadDatabase
	Public Property MyriadDatabase As MyriadDatabase
		Get
			Return _MyriadDatabase
		End Get
		Private Set(value As MyriadDatabase)
			' When the field is Nothing, the value is always stored and a change is raised, even
			' if the new value is also Nothing.
			If _MyriadDatabase Is Nothing OrElse _MyriadDatabase.Equals(value) = False Then
				_MyriadDatabase = value
				NotifyPropertyChanged(NameOf(MyriadDatabase))
			End If
		End Set
	End Property
	Private Sub _MyriadDatabase_LogActionEvent(sender As MyriadDatabase, logItem As EventItem) Handles _MyriadDatabase.LogActionEvent
		If logItem Is Nothing Then Return   ' I'm not sure yet whether we'll see this event work to order, so...

		' Send the new log message to any tile that is collecting log messages centrally
		AddEventToDirectoryAsync(logItem)
	End Sub

	''' <summary>
	''' The current location info for this computer.
	''' This is set while the database is open, and is used to localise information as required.
	''' </summary>
	Public Property LocationInfo As LocationInfo
		Get
			Return _LocationInfo
		End Get
		Set(value As LocationInfo)
			If _LocationInfo Is Nothing OrElse _LocationInfo.Equals(value) = False Then
				_LocationInfo = value
				NotifyPropertyChanged(NameOf(LocationInfo))
			End If
		End Set
	End Property
	''' <summary>
	''' The current location info for this computer.
	''' This is set while the database is open, and is used to localise information as required.
	''' </summary>
	Private _LocationInfo As LocationInfo

	''' <summary>
	''' Contains a list of stations currently selected by the user.
	''' </summary>
	Public ReadOnly Property ActiveStations As ObservableDictionary(Of Integer, ActiveStationInfo)
		Get
			Return _ActiveStations
		End Get
	End Property
	''' <summary>
	''' Contains a list of stations currently selected by the user.
	''' </summary>
	Private _ActiveStations As ObservableDictionary(Of Integer, ActiveStationInfo)

	''' <summary>
	''' Returns the first active station info, or Nothing if there are no active stations
	''' </summary>
	Public Function GetFirstActiveStation() As ActiveStationInfo
		' -1 means "no station". RemoveActiveStation ignores negative ids, consistent with this.
		If ActiveStations.Count = 0 Then Return Nothing
		Return ActiveStations.Values.FirstOrDefault
	End Function

	''' <summary>
	''' Returns the first active station id, or -1 if there are no active stations
	''' </summary>
	Public Function GetFirstActiveStationId() As Integer
		If ActiveStations.Count = 0 Then Return -1
		Return ActiveStations.Keys.FirstOrDefault
	End Function

	''' <summary>
	''' Returns the first active station id for attributes (not the actual child active station id).
	''' If there are no active stations, returns -1 (indicating no active station at all);
	''' if active stations list, but the first no longer exists, returns -1 also (so causes
	''' attributes to be kept in a holding queue and work updated later when the child active station comes online)
	''' </summary>
	Public Function GetFirstActiveAttributesStationId() As Integer
		If ActiveStations.Count = 0 Then Return -1
		Try
			' A first entry with no StationInfo throws here, and that is reported as -1 as well.
			Return ActiveStations.Values.FirstOrDefault.StationInfo.FamilyStationId
		Catch ex As Exception
			Return -1
		End Try
	End Function

	''' <summary>
	''' Add a new active station to the list of this computer's open ones.
	''' </summary>
	''' <param name="activeStation">The newly activated station.</param>
	Friend Sub AddActiveStation(activeStation As ActiveStationInfo)
		' Bad input is ignored silently. No exception reaches the caller.
		If activeStation Is Nothing OrElse activeStation.StationInfo Is Nothing Then Return ' Delegate the error to the caller, which should catch the erroneous value.

		' A station id already present is ignored, and the entry already stored is kept.
		Dim stationId As Integer = activeStation.StationInfo.StationId
		' We should have been checked to ensure it isn't already open, but let's just be safe...
		If ActiveStations.ContainsKey(stationId) Then Return

		Try
			ActiveStations.Add(stationId, activeStation)
			activeStation.SetCurrentUser(My.Application.CurrentUser)
		Catch ex As Exception
			ReportError(DatabaseResources.AddingNewOpenStationToMyriadPlayoutText, ex, False)
			Return ' if there's a problem, don't switch anything over
		End Try

		' Only the first station opened is bound to favourites, web services and SmartInfo
		' engines. Stations added later don't retarget them.
		If ActiveStations.Count = 1 Then
			'If this is the first active station, connect it to the app's favourites and webservices.
			If Favourites IsNot Nothing Then
				Favourites.StationId = stationId
				Favourites.SplitManagerConnection = activeStation.SplitManager
			End If
			If SharedWebServiceHost IsNot Nothing Then
				SharedWebServiceHost.StationId = stationId
				SharedWebServiceHost.Qae = activeStation?.Qae
			End If

			' Also, if the smartinfo engine is running assign it to this station
			If SmartInfoEngines IsNot Nothing Then
				For Each engine As SmartInfoEngine In SmartInfoEngines.Engines.Values
					If engine IsNot Nothing Then engine.StationId = stationId
				Next
			End If
		End If
	End Sub

	''' <summary>
	''' Remove the station from the list of this computer's open stations.
	''' </summary>
	Friend Sub RemoveActiveStation(stationId As Integer)
		' Negative ids match the -1 "no station" value returned by the getters above.
		If stationId < 0 Then Return

		If ActiveStations.ContainsKey(stationId) Then
			Try
				ActiveStations.Remove(stationId)
			Catch ex As Exception
				' Don't worry if this fails for some reason.
			End Try
		End If

		' If we've closed our last open station, stop sending favourites playback etc to the network
		If ActiveStations.Count = 0 Then
			If Favourites IsNot Nothing Then
				' Here 0 means "no station", not the -1 used by the getters.
				Favourites.StationId = 0
				Favourites.SplitManagerConnection = Nothing
			End If
			If SharedWebServiceHost IsNot Nothing Then
				With SharedWebServiceHost
					.Qae = Nothing
					.StationId = 0
				End With
			End If

			' Similarly, if the smartinfo engine is running revoke it
			If SmartInfoEngines IsNot Nothing Then
				For Each engine As SmartInfoEngine In SmartInfoEngines.Engines.Values
					If engine IsNot Nothing Then engine.StationId = 0
				Next
			End If
		End If
	End Sub


	''' <summary>
	''' Set to True when the Select Stations Process is active.
	''' </summary>
	''' <remarks>This is used to prevent other windows, such as MediaWall, opening while we are renewing connections.</remarks>
	Public Property IsSelectingStationProcessActive As Boolean
		Get
			Return _IsSelectingStationProcessActive
		End Get
		Set(value As Boolean)
			' The guard avoids raising change notifications when the value is set to what it
			' already is.
			If _IsSelectingStationProcessActive.Equals(value) = False Then
				_IsSelectingStationProcessActive = value
				NotifyPropertyChanged(NameOf(IsSelectingStationProcessActive))
			End If
		End Set
	End Property
	''' <summary>
	''' Set to True when the Select Stations Process is active.
	''' </summary>
	''' <remarks>This is used to prevent other windows, such as MediaWall, opening while we are renewing connections.</remarks>
	Private _IsSelectingStationProcessActive As Boolean

	''' <summary>
	''' A list of active windows in the application.
	''' This is used by a variety of processes.
	''' </summary>
	Friend ReadOnly Property ActiveTiles As List(Of IViewTile)
		Get
			Return _ActiveTiles
		End Get
	End Property
	''' <summary>
	''' A list of active windows in the application.
	''' This is used by a variety of processes.
	''' </summary>
	Private ReadOnly _ActiveTiles As List(Of IViewTile)

	''' <summary>
	''' Identify and locate a running instance of view window in the application of type (Type).
	''' Return this value with type-cast, or Nothing if no open window matches.
	''' </summary>
	Friend Function GetFirstViewTileOfType(Of T)() As IViewTile
		' TypeOf also matches types derived from T or implementing T.
		Return (From p As IViewTile In _ActiveTiles Where TypeOf p Is T Select p).FirstOrDefault
	End Function

	''' <summary>
	''' Identify and locate a running instance of view window in the application of type (Type).
	''' Return this value with type-cast, or Nothing if no open window matches.
	''' </summary>
	''' <remarks>This option only returns a value if it's for a specific station.</remarks>
	Friend Function GetFirstViewTileOfType(Of T)(stationId As Integer) As IViewTile
		' A negative id means "any station", so this returns the first matching tile whatever its
		' station.
		If stationId < 0 Then   ' no stationid has been specified
			Return (From p As IViewTile In _ActiveTiles Where TypeOf p Is T Select p).FirstOrDefault
		Else
			' Some of these windows will be station specific, while others will be Nothing (for all stations)
			Dim windowList As List(Of IViewTile) = GetAllViewTilesOfType(Of T)()
			If windowList Is Nothing Or windowList.Count = 0 Then Return Nothing

			Return (From p As IViewTile In windowList Where stationId = p.StationId).FirstOrDefault
		End If
	End Function

	''' <summary>
	''' Return a list of all views of type (Type).
	''' Returns Nothing if no views of this type are currently open.
	''' Returns (Type) as an element in the list.
	''' </summary>
	Friend Function GetAllViewTilesOfType(Of T)() As List(Of IViewTile)
		' ToList returns an empty list, never Nothing, when no tile matches.
		Return (From p As IViewTile In _ActiveTiles Where TypeOf p Is T Select p).ToList
	End Function


	''' <summary>
	''' The local copy of the database replication service.
	'''	Used to answer requests for a remote computer connection to this computer's database.
	''' For some reason it keeps getting garbage collected, so I've stored a handle to it here instead.
	''' </summary>
	Friend Property DirectoryDatabase As DirectoryDatabase
		Get
			Return _DirectoryDatabase
		End Get
		Set(value As DirectoryDatabase)
			_DirectoryDatabase = value
		End Set
	End Property
	''' <summary>
	''' The local copy of the database replication service.
	''' </summary>
	Private _DirectoryDatabase As DirectoryDatabase

	''' <summary>
	''' Store the current user, so all objects can easily find out who it is.
	''' </summary>
	Friend Property CurrentUser As MyriadUser
		Get
			Return _CurrentUser
		End Get
		Set(value As MyriadUser)
			' The database copy is updated only if a database is open when the user changes.
			If _CurrentUser Is Nothing OrElse _CurrentUser.Equals(value) = False Then
				_CurrentUser = value
				' Reads back through the property, which now holds the new value.
				If MyriadDatabase IsNot Nothing Then MyriadDatabase.CurrentUser = CurrentUser
				NotifyPropertyChanged(NameOf(CurrentUser))
			End If
		End Set
	End Property
	''' <summary>
	''' Store the current user, so all objects can easily find out who it is.
	''' </summary>
	Private _CurrentUser As MyriadUser


	''' <summary>
	''' Set to True when any of the login processes are active.
	''' </summary>
	''' <remarks>Used as an anti-recursion gadget, or to prevent other windows, such as MediaWall, opening while we are renewing connections.</remarks>
	Public Property IsLoginProcessActive As Boolean
		Get
			Return _IsLoginProcessActive
		End Get
		Friend Set(value As Boolean)
			If _IsLoginProcessActive.Equals(value) = False Then
				_IsLoginProcessActive = value
				NotifyPropertyChanged(NameOf(IsLoginProcessActive))
			End If
		End Set
	End Property
	''' <summary>
	''' Set to True when any of the login processes are active.
	''' </summary>
	''' <remarks>Used as an anti-recursion gadget, or to prevent other windows, such as MediaWall, opening while we are renewing connections.</remarks>
	Private _IsLoginProcessActive As Boolean


	''' <summary>
	''' An editing/browsing window for the <see cref="MediaItem"/>s broadcast in a given time period.
	''' </summary>
	Public Property MediaReportWindowPreferences As MediaLibraryTilePreferences
		Get
			Return _MediaReportWindowPreferences
		End Get
		Set(value As MediaLibraryTilePreferences)
			If _MediaReportWindowPreferences Is Nothing OrElse _MediaReportWindowPreferences.Equals(value) = False Then
				_MediaReportWindowPreferences = value
				NotifyPropertyChanged(NameOf(MediaReportWindowPreferences))
			End If
		End Set
	End Property
	''' <summary>
	''' An editing/browsing window for the <see cref="MediaItem"/>s broadcast in a given time period.
	''' </summary>
	Private _MediaReportWindowPreferences As MediaLibraryTilePreferences

	''' <summary>
	''' An editing/browsing window for the <see cref="MediaItem"/>s broadcast in a given time period.
	''' </summary>
	Public Property ReplicateMediaWindowLibraryPreferences As MediaLibraryTilePreferences
		Get
			Return _ReplicateMediaWindowLibraryPreferences
		End Get
		Set(value As MediaLibraryTilePreferences)
			If _ReplicateMediaWindowLibraryPreferences Is Nothing OrElse _ReplicateMediaWindowLibraryPreferences.Equals(value) = False Then
				_ReplicateMediaWindowLibraryPreferences = value
				NotifyPropertyChanged(NameOf(ReplicateMediaWindowLibraryPreferences))
			End If
		End Set
	End Property
	''' <summary>
	''' An editing/browsing window for the <see cref="MediaItem"/>s broadcast in a given time period.
	''' </summary>
	Private _ReplicateMediaWindowLibraryPreferences As MediaLibraryTilePreferences


	''' <summary>
	''' Returns False when the item is Nothing, when no database is open, or when the write fails. A
	''' failed extro scan never causes False.
	''' </summary>
	Friend Shared Function MediaItemRecorded(item As MediaItem) As Boolean
		DebugEnterMethod(DebugMode.Normal)

		If item Is Nothing Then
			DebugExitMethod(DebugMode.Problem, "no media item")
			Return False
		End If

		If My.Application.MyriadDatabase Is Nothing Then
			DebugExitMethod(DebugMode.Problem, "No Myriad database open")
			Return False
		End If

		With My.Application.MyriadDatabase
			' Look for an appropriate extro start. Don't replace any if it fails.
			If item.ItemType <> MediaItemTypes.VoxPop AndAlso .DatabaseSettings.Media.AutoExtroRecordings Then

				DebugAppend("Scanning for extro")

				Dim extroStart As TimeSpan
				Using audioFileCopier As New CopyAudioFileNAudio
					' Only a Success result with a positive start replaces the item's extro.
					' Invalid audio or any other result keeps the existing extro, and the
					' recording is still saved below.
					Select Case audioFileCopier.AutoFindExtroBydB(item.MediaLocation, item.MediaLength.End, .DatabaseSettings.Media.AutoExtroThresholddB, item.Levels?.CustomGaindB, extroStart)
						Case Multimedia6.CopyResultEnum.AudioIsNotValid
							' No valid audio present
						Case Multimedia6.CopyResultEnum.Success
							If extroStart > TimeSpan.Zero Then item.Extro.Start = extroStart
						Case Else
							' Foul!
					End Select
				End Using
			End If

			' This is an exact, case-sensitive match, so only recordings still carrying the
			' default title are renamed. They get the current local time in the "g" (short date
			' and short time) format, and their colours go back to the defaults.
			If item.ItemTitle.Equals("Recording") Then
				item.ItemTitle = String.Format(GeneralResources.Recorded0Text, DateTime.Now.ToString("g"))
				item.UseCustomColors = False
				item.BackColor = MediaItem.DefaultBackColor
			End If
			' NoSplitPlaybackReload is always set. The overwrite prompt is suppressed only when
			' application message boxes are suppressed.
			Dim flags As MyriadMedia.WriteMediaItemFlags = MyriadMedia.WriteMediaItemFlags.NoSplitPlaybackReload
			If My.Application.SuppressApplicationMessageBoxes Then flags = flags Or MyriadMedia.WriteMediaItemFlags.SuppressOverwriteMessage
			' This has to happen before WriteItem so the stored record no longer carries the
			' in-progress status.
			item.ItemStatus = Nothing ' Take out the .InProgress tag...
			If .Media.WriteItem(item, MediaItemAdditionalInfoEnum.Tracktion, flags) Then
				' Have made the file now permanently our own, so we can edit it at our leisure.
				Select Case item.ContentType
					' Only radio tracks and podcast recordings lose the temporary attribute. Other
					' content types are written but their files are left as they are.
					Case MediaContentTypesEnum.RadioTrack, MediaContentTypesEnum.PodcastRecording
						' Now, make the file permanently our responsibility
						ClearTemporaryFileAttribute(item.MediaLocation)
						Dim peakFilename As String = Multimedia6.PeakFile.GetPeakFilename(item.MediaLocation)
						' In VB, comparing a string to "" with ">" is true for any non-empty
						' string and false for Nothing, so an empty peak name is skipped.
						If peakFilename > "" Then ClearTemporaryFileAttribute(peakFilename)
				End Select

				' The history entry and the RecordingSaved notification are sent only after
				' WriteItem succeeds. A failed write returns False without either.
				.Media.LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.AddNewAudioFile, item.MediaId, "", "", DirectoryEventStatusEnum.Success)

				' Inform all interested parties that the recording has been saved.
				Dim notificationStructure As New EventNotificationStructure(EventNotificationStructure.SourceEnum.RecordingSaved, New RecordingSavedNotificationMessage(item.MediaId))
				My.Application.EventNotifier.SendNotification(notificationStructure)

				DebugExitMethod(DebugMode.Normal, "Success")
				Return True
			Else
				DebugExitMethod(DebugMode.Normal, "Failed to write item")
				Return False
			End If
		End With
	End Function


	''' <summary>
	''' Notification system so cool apps don't need to keep track of who's doing what when.
	''' </summary>
	Public ReadOnly Property EventNotifier As EventNotifier
		Get
			Return _EventNotifier
		End Get
	End Property
	''' <summary>
	''' Notification system so cool apps don't need to keep track of who's doing what when.
	''' </summary>
	Private _EventNotifier As EventNotifier

	Friend ReadOnly Property LicenseManager As Licensing6.LicenseManager
		Get
			Return _LicenseManager
		End Get
	End Property


#End Region


#Region "Methods"

	Private Sub RequestFeaturesCodeFeaturesHandler(sender As Object, e As RequestFeaturesEventArgs)
		With e
			' A missing features code is treated as empty, which falls through to the evaluation
			' or no-licence text.
			Dim featuresCodefeatures As String = If(.FeaturesCode, "")
			Dim licenseInfo As String = ""
			' The first character of the features code chooses the licence type, and the second
			' Select Case below reuses the same rule. A Nothing code was turned into "" above, and
			' Left on "" gives "", so it lands in Case Else.
			Select Case Left(featuresCodefeatures, 1)
				Case "F"
					' (note: Fo can't be trusted; Fv may be an onAir schedule editor, but we won't treat it as that)

					licenseInfo = DatabaseResources.MyriadPlayoutFullLicenseText

				Case "A"
					licenseInfo = DatabaseResources.MyriadPlayoutAdminLicenseText

				Case "L"
					licenseInfo = DatabaseResources.MyriadPlayoutLiteLicenseText

				Case "S"
					licenseInfo = DatabaseResources.MyriadScheduleLicenseText

				Case Else
					' An unrecognised code on a non-evaluation licence leaves LicenseTypeInfo
					' empty.
					If .LicenseType = LicenseTypeEnum.EvaluationLicense Then licenseInfo = DatabaseResources.MyriadPlayoutFullEvaluationLicenseText
			End Select
			.LicenseTypeInfo = licenseInfo

			Select Case Left(featuresCodefeatures, 1)
				Case "F"
					' Split playbacks can be added as SECOND and subsequent station playbacks
					' (starting from version 4-053)
					Dim stationPlaybacks As Integer = 1
					Dim splitPlaybacks As Integer = 0
					' Playback counts are read only for "F" codes. Items are split on commas with
					' no trimming, so a space after a comma stops the prefix from matching.
					Dim licensedFeatures() As String = featuresCodefeatures.Split(","c)
					For Each licensedFeature As String In licensedFeatures
						' "qcount=" and "scount=" are both 7 characters long, so Substring(7) is
						' just the number. For example, "qcount=3" sets stationPlaybacks to 3. If
						' the rest is not an integer, TryParse sets the count to 0 rather than
						' leaving its starting value.
						If licensedFeature.StartsWith("qcount=", StringComparison.InvariantCultureIgnoreCase) Then
							' This is a custom feature setting, for LITE licences.
							Integer.TryParse(licensedFeature.Substring(7), stationPlaybacks)
						ElseIf licensedFeature.StartsWith("scount=", StringComparison.InvariantCultureIgnoreCase) Then
							' This is a custom feature setting, for LITE licences.
							Integer.TryParse(licensedFeature.Substring(7), splitPlaybacks)
						End If
					Next

					Dim playbackInfo As String = ""
					' The suffix is built only when the licence allows more than the default
					' single station playback or any split playback. For example,
					' "F,qcount=2,scount=1" gives the prefix formatted with 2, then ", " and the
					' split text formatted with 1, then ")". A plain "F" leaves playbackInfo
					' empty.
					If stationPlaybacks > 1 Or splitPlaybacks > 0 Then
						playbackInfo &= String.Format(DatabaseResources.ValueStationPlaybackPrefixText, stationPlaybacks)
						If splitPlaybacks > 0 Then
							playbackInfo &= ", " & String.Format(DatabaseResources.ValueSplitPlaybackText, splitPlaybacks)
						End If
						playbackInfo &= ")"
					End If

					.Features = String.Format(DatabaseResources.LogEditingPlayback0OnAirControlSegueEditorSmartinfoText, playbackInfo)
				Case "A"
					.Features = DatabaseResources.LogEditingNoPlaybackSegueEditorSmartinfoText
				Case "L"
					' Only SmartInfo engines use the lite-mode features at present.
					.Features = DatabaseResources.SmartinfoDoesNotIncludeLogEditingOrPlaybackText
				Case "S"
					' All running full-time on a Myriad Schedule computer, the full version of Myriad Playout
					' cannot be used here. Note that Myriad Schedule is merely supplied as a limited-features version of Myriad Playout.
					.Features = DatabaseResources.MyriadScheduleApplicationOnlyCannotUseMyriadPlayoutText
				Case Else
					' Unrecognised - should a future version have added a new code, don't leave it blank
					If .LicenseType = LicenseTypeEnum.EvaluationLicense Then
						' The line break is passed in as the {0} argument of the resource text.
						.Features = String.Format(DatabaseResources.EvaluationLicense0EvaluationFeaturesEnabledText, vbCrLf)
					Else
						.Features = String.Format(DatabaseResources.NoLicenseFound0AllLicensedFeaturesDisabledText, vbCrLf)
					End If
			End Select

			' And let's see if it can be used as a current Autoplayer 
			If featuresCodefeatures.IndexOf(",AP", StringComparison.InvariantCultureIgnoreCase) > 0 Then
				.Features &= vbCrLf & DatabaseResources.AutoplayerFeaturesEnabledText
			End If
		End With
	End Sub

#End Region


End Class
