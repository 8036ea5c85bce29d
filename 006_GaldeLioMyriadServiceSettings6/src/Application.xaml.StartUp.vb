Imports System.IO
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Common6.UI.TelerikMethods
Imports GaldeLio.Directory6
Imports GaldeLio.Directory6.UI
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.MyriadServiceSettings6.My.Resources
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.Licensing6

Partial Public Class Application

	''' <summary>
	''' Startup runs in a fixed order: theme, user-settings upgrade, command-line flags, debug
	''' logging, the single-instance check, metrics, and then profile and settings loading. The main
	''' window is created early but only shown at the end, once first-run setup has finished or been
	''' declined.
	''' </summary>
	Private Async Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup

		' The theme follows the computer's setting and is merged into the application resources
		' before any window exists.
		SetTheme(ThemeEnum.ComputerSynchronised, My.Application.Resources.MergedDictionaries)

		Try
			' When UpgradeRequired is set, values are carried over from the previous settings
			' version and the flag is cleared and saved, so the upgrade runs only once. Any
			' exception is swallowed so startup carries on with the current settings.
			If My.Settings.UpgradeRequired Then
				My.Settings.Upgrade()
				My.Settings.UpgradeRequired = False
				My.Settings.Save()
			End If
		Catch ex As Exception
		End Try

		' The /silent switch is matched anywhere in the raw command line, ignoring case.
		' CmdLineSilent is later passed to directory creation and chooses the reporting level for
		' profile loading.
		CmdLineSilent = Environment.CommandLine.IndexOf("/silent", StringComparison.InvariantCultureIgnoreCase) >= 0

		Xceed.Wpf.Toolkit.Licenser.LicenseKey = "<XCEED-LICENSE-KEY>"

		' Debug logging is set up from the command-line arguments before EnterMethod, so the
		' method trace below is captured.
		InitDebug(Environment.GetCommandLineArgs.ToList)

		EnterMethod()

		' Each library's debug mode is set from the same SharedConfig, so library logging matches
		' this application's.
		Append("Setting library debug modes", DebugMode.Info, DebugIndent.None)
		CommonShared.SetDebugMode(SharedConfig)
		CommonUIShared.SetDebugMode(SharedConfig)
		DirectoryShared.SetDebugMode(SharedConfig)
		MediaEngCoreUIShared.SetDebugMode(SharedConfig)
		DbCoreUIShared.SetDebugMode(SharedConfig)
		PlayoutCoreUIShared.SetDebugMode(SharedConfig)

		' A second running copy exits at once with RestartRequested, before metrics, settings or
		' windows are created.
		If IsApplicationAlreadyRunning(False) Then
			Shutdown(ExitCodesEnum.RestartRequested)
			Exit Sub
		End If

		Append("Initialising Statistics", DebugMode.Info, DebugIndent.None)
        ' Metrics start with the connection string and key constants, and the computer name
        ' becomes the error-report user id.
        AppMetrics.InitializeApplication(New Metrics.InitMetricsParams(APPINSIGHTS_CONNECTIONSTRING, RAYGUN_API_KEY, True), "Settings")
		Metrics.SetRaygunUserId(My.Computer.Name)

		' Assigning MainWindow here makes it the application's main window while still hidden. It
		' is shown only at TidyUpAndExit.
		Dim MainWindow As New MainWindow
		Me.MainWindow = MainWindow

		' '  Load the settings
		Dim StartupResult As ExitCodesEnum = Await StartApplicationAsync()
		' Any result other than Success from StartApplicationAsync becomes the process exit code,
		' for example UserCancelledOrExitedApplication when profile selection is cancelled.
		If StartupResult <> ExitCodesEnum.Success Then
			Shutdown(StartupResult)
			Exit Sub
		End If

		' '  Is the software not yet setup correctly in Myriad i.e first run?
		If String.IsNullOrWhiteSpace(SharedSettings?.FileLocations?.Data) Then
			' An empty Data location in the shared settings is treated as a first run. Declining
			' the prompt jumps straight to showing the main window with nothing configured.
			If MessageBox.Show(DatabaseResources.MyriadAutomaticallyConfiguredToRunLocallyOnThisPCPromptText, GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) <> MessageBoxResult.Yes Then
				GoTo TidyUpAndExit
			End If
			Dim IsComplete As Boolean
			StartupResult = Await DoAutomaticLocalSetupAsync()
			' Only the two database-creation failures shut the application down. WizardCancelled,
			' UserCancelled, CouldNotReadSettingsFromMyriadAnywhere and other codes fall through,
			' so the main window still opens, just without the success message.
			Select Case StartupResult
				Case ExitCodesEnum.Success
					IsComplete = True
                    Exit Select
				Case ExitCodesEnum.CouldNotCreateSQLDatabaseConnectionSettings, ExitCodesEnum.CouldNotCreateMyriadDatabase
					Shutdown(StartupResult)
					Exit Sub
                Case Else
                    Exit Select
			End Select
			If IsComplete Then MessageBox.Show(DatabaseResources.MyriadSystemHasBeenAutomaticallyConfiguredText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
		End If

		' '  Show the application window.
TidyUpAndExit:
		' This line is reached after a normal start and also by the GoTo when the first-run prompt
		' is declined.
		Me.MainWindow.Show()

		ExitMethod()

	End Sub

	''' <summary>
	''' Chooses the profile, sets up file logging, loads the shared, playout and management-service
	''' settings, obtains a license and configures updates. It returns Success or the reason to
	''' stop, and Application_Startup shuts down on anything else.
	''' </summary>
	Private Async Function StartApplicationAsync() As Task(Of ExitCodesEnum)
		EnterMethod()
		Append("Selecting Profile", DebugMode.Info, DebugIndent.None)

		Dim ProfileName As String
		' The profile comes from the /Profile switch when present. Otherwise single-profile
		' installs use "Profile1", and multi-profile installs show the selection window
		' preselected with the last used profile.
		ProfileName = GetStringSection2(Environment.CommandLine, "/Profile", "=", False, " ", True)
		If ProfileName = "" Then

			If Not Profiles.IsMultiProfilesEnabled Then
				ProfileName = "Profile1"
			Else

				Dim SelectProfileParams As New SelectProfileParams With {.SelectedProfileName = My.Settings.LastProfile}
				ProfileName = SelectProfileWindow.Show(ProfileDescription.LocationTypeFlags.AllSoftware, Nothing, SelectProfileParams)
				' An empty name from the window means it was cancelled. Otherwise the name is
				' re-read from SelectProfileParams, which the window updates.
				If ProfileName = "" Then
					ExitMethod("No profile selected")
					Return ExitCodesEnum.UserCancelledOrExitedApplication
				End If
				ProfileName = SelectProfileParams.SelectedProfileName
			End If
		End If
		' ProfileName is stored on the application before anything else runs, because the log
		' path, settings files and the later automatic setup all read it.
		Me.ProfileName = ProfileName

		' Log files go under the profile's local files directory, in Logs\MyriadServiceSettings6.
		MediaEngCoreShared.AppLog.SetupLogging(GetLocalFilesDirectory(ProfileName) & "\Logs\MyriadServiceSettings6", AppLog.FileFlags.StandardDebugLogging)
		MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "", String.Format(GeneralResources.LoadedProfileValueText, ProfileName))
		' The profile is remembered so the next multi-profile start preselects it. A failed save
		' is ignored.
		My.Settings.LastProfile = ProfileName
		Try
			My.Settings.Save()
		Catch ex As Exception

		End Try

		Dim MyriadProfileDirectory As String = MediaEngCoreShared.GetMyriadLocalFilesDirectory(ProfileName, MediaEngCoreShared.MyriadVersionEnum.MyriadPlayout6)

		' CmdLineSilent is passed through to the directory creation. Failure stops startup with
		' ProfileDirectoryCannotBeCreated.
		If Not SharedMethods.CreateDirectory(MyriadProfileDirectory, CmdLineSilent) Then
			ExitMethod($"Failed to create Profile directory '{MyriadProfileDirectory}'")
			Return ExitCodesEnum.ProfileDirectoryCannotBeCreated
		End If

		SharedSettings = New SharedSettings
		' In silent mode no load warnings are reported; otherwise user warnings are. Only
		' FailedLoadingSettings shows a message, and startup continues in every case.
		Dim Result As SharedSettings.LoadSettingsResultEnum = SharedSettings.LoadProfile(ProfileName, True, If(CmdLineSilent, SharedSettings.LoadProfileReportingLevelFlags.None, SharedSettings.LoadProfileReportingLevelFlags.UserWarning))

		Select Case Result
			Case SharedSettings.LoadSettingsResultEnum.FailedLoadingSettings
				MessageBox.Show(DatabaseResources.ThereIsAProblemWithYourSettingsText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
			Case SharedSettings.LoadSettingsResultEnum.SettingsFileDoesNotExist
			Case SharedSettings.LoadSettingsResultEnum.SettingsLoadedAndExists
		End Select

		' PlayoutSettings is built for the fixed SoftwareType and kept on the application.
		' DoAutomaticLocalSetupAsync, DoHardwareAutoSetupAsync and SetupUpdateHandlerAsync all
		' read and save this same instance.
		Dim PlayoutSettings As New PlayoutSettings(My.Application.SoftwareType)
		PlayoutSettings.LoadProfile(ProfileName, True)
		Me.PlayoutSettings = PlayoutSettings

		' The management-service settings are loaded here to read StartPlayoutDaemon for the
		' licensing call.
		Dim ManagementServiceSettings As New ManagementServiceSettings
		ManagementServiceSettings.LoadProfile(ProfileName)

		' The manager receives LIDETAILS, and its feature requests are routed to
		' RequestFeaturesCodeFeaturesHandler, which turns feature codes into display text.
		Dim myLicenseManager As New LicenseManager(LIDETAILS, "MyriadPlayout5", True, True) With {
			.RequestFeaturesDelegate = AddressOf RequestFeaturesCodeFeaturesHandler
		}

		Dim StartDaemon As Boolean = ManagementServiceSettings.StartPlayoutDaemon
		' The last argument is the inverse of StartPlayoutDaemon. The manager is stored in
		' _LicenseManager so its LicenseInstalled event is handled. The return value below does
		' not depend on the licensing result.
		Dim IsLicensed As Boolean = Await myLicenseManager.GetValidLicenseAsync(LICENSE_PRODUCTID, My.Application.Info.AssemblyName, False, Not StartDaemon)
		_LicenseManager = myLicenseManager

        ' SetupUpdateHandlerAsync reads PlayoutSettings.Updates, so it must come after
        ' PlayoutSettings is assigned above.
        Await SetupUpdateHandlerAsync()

		ExitMethod("Success")
		Return ExitCodesEnum.Success
	End Function

	''' <summary>
	''' Runs the first-run wizard: it can link to a station by API key, then finds the data folder
	''' and a SQL instance, picks or creates the content database, creates the security database and
	''' administrator, and can set up replication and the station enabler. It then saves the
	''' settings and runs the firewall, media-engine and hardware steps. Progress shows in a
	''' multi-line progress window that is hidden around each dialog.
	''' </summary>
	Private Async Function DoAutomaticLocalSetupAsync() As Task(Of ExitCodesEnum)
		Dim APIKey As String = ""
		Dim StationInfo As BroadcastDotRadio.BRStationInformation = Nothing
		Dim MyriadAnywhere As BroadcastDotRadio.BRMyriadAnywhereInformation = Nothing

		' With MultiLine set, each AddAction starts a new progress line. Each line's progress and
		' success are set as its step completes.
		Dim Progress As New ProgressClass(DatabaseResources.SettingUpEllipsisText, False) With {
			.MultiLine = True,
			.MultiLineCaption = DatabaseResources.SettingUpMyriadText,
			.ShowSuccess = True
		}
		Dim ProgressBarWindow As New ProgressBarWindow(Progress) With {
			.WindowStartupLocation = WindowStartupLocation.CenterScreen,
			.Width = 550
		}
		ProgressBarWindow.Show()

		Using WaitCursor As New WaitCursor

			' ' Link to a GaldeLio Station?
			WaitCursor.DisableCursorOverride = True
			' The progress window is shown and then collapsed so the questions below are not
			' hidden behind it. The wait-cursor override is disabled while the user answers.
			ProgressBarWindow.Visibility = Visibility.Collapsed
			Dim StationNameResult As MessageBoxResult
			StationNameResult = MessageBox.Show(DatabaseResources.LinkToAGaldeLioStationPromptText, DatabaseResources.AutomaticSetupText, MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
			' Cancel ends the wizard. No continues unlinked with APIKey empty, and that empty key
			' later skips the replication flag, the replication dialog and the key on the station
			' record.
			If StationNameResult = MessageBoxResult.Cancel Then
				ProgressBarWindow.Close()
				Return ExitCodesEnum.WizardCancelled
			End If

			If StationNameResult = MessageBoxResult.Yes Then
				Select Case MessageBox.Show("Do you already know the GaldeLio 'Station Playout API' Key for this Station?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question)
					Case MessageBoxResult.Yes
						' The input box accepts only GUID characters. APIKey is both the default
						' value and the result.
						Dim InputBox As New GoodInputBoxParams(GoodInputBoxParams.ValidCharsEnum.GuidCharacters)
						If Not GoodInputbox.Show("What is the GaldeLio 'Station Playout API' Key for this Station as displayed on the GaldeLio portal?", APIKey, APIKey, "GaldeLio API Key", InputBox) Then
							ProgressBarWindow.Close()
							Return ExitCodesEnum.WizardCancelled
						End If

					Case MessageBoxResult.No
						' Answering No opens the browser login. Nothing means the window closed
						' without the portal supplying a key.
						APIKey = GetGaldeLioApiKey()
						If APIKey Is Nothing Then
							ProgressBarWindow.Close()
							Return ExitCodesEnum.WizardCancelled
						End If

				End Select

				Dim apiKeyGuid As Guid
				' The key must parse as a Guid whichever way it was obtained.
				If Not Guid.TryParse(APIKey, apiKeyGuid) Then
					MessageBox.Show("The 'Station Playout API' Key is not valid.", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
					ProgressBarWindow.Close()
					Return ExitCodesEnum.WizardCancelled
				End If

				' ' Read the BR API key for the linked station ID.
				ProgressBarWindow.Visibility = Visibility.Visible
				WaitCursor.DisableCursorOverride = False

				' Any failure or exception text from the station lookup aborts as WizardCancelled.
				' On success the station name is appended to the progress caption.
				Dim stationResult As ObjectResult(Of BroadcastDotRadio.BRStationInformation) = Await BroadcastDotRadio.ReadStationInformationAsync(APIKey)
				If stationResult.FailOrExceptionMessage() > "" Then
					WaitCursor.DisableCursorOverride = True
					MessageBox.Show($"{stationResult.FailOrExceptionMessage()}", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
					ProgressBarWindow.Close()
					Return ExitCodesEnum.WizardCancelled
				End If
				StationInfo = stationResult.Result
				Progress.MultiLineCaption &= $" - {StationInfo?.StationName}"

				' A failure here returns CouldNotReadSettingsFromMyriadAnywhere. That is not one
				' of the fatal codes, so Application_Startup still opens the main window.
				Dim resultAnywhere = Await BroadcastDotRadio.ReadStationAnywhereInformationAsync(APIKey)
				If resultAnywhere.FailOrExceptionMessage() > "" Then
					WaitCursor.DisableCursorOverride = True
					MessageBox.Show($"{resultAnywhere.FailOrExceptionMessage()}", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
					ProgressBarWindow.Close()
					Return ExitCodesEnum.CouldNotReadSettingsFromMyriadAnywhere
				End If
				MyriadAnywhere = resultAnywhere.Result

			End If

			ProgressBarWindow.Visibility = Visibility.Visible

			' The Finally block closes the progress window on every exit from this Try, including
			' the early returns inside it. Unexpected exceptions are reported and mapped to
			' WizardCancelled.
			Try
				' ' Create a config file
				PlayoutSettings.Startup.AutoOpenDatabase = True
				' These two flags are written out by the PlayoutSettings.SaveProfile call further
				' down.
				PlayoutSettings.Connections.ServiceHostHttpEnabled = True

				' ' Locate & set the Data folder in the Shared Settings
				Progress.CurrentActionCaption = DatabaseResources.FindingDataLocationEllipsisText
				Progress.CurrentActionProgress = 0
				' An empty DataFolder skips both the data location and the SQL instance steps. The
				' connection string used below is then whatever the loaded profile already had.
				Dim DataFolder As String = MediaEngCoreShared.FindDataLocation(False)
				If DataFolder > "" Then
					Progress.CurrentActionProgress = 100
					Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
					SharedSettings.FileLocations.Data = DataFolder

					' ' Locate & set the Db Engine Instance in the Shared Settings
					Dim SqlInstance As String = ""
					Progress.AddAction(DatabaseResources.FindingDatabaseEngineEllipsisText)
					Progress.CurrentActionProgress = 0

					' /ForceLocalDb skips the SQL Server search and goes straight to LocalDB.
					' Otherwise GetLocalSQLDBInstances is searched with Version 11.0.
					Dim ForceLocalDb As Boolean = Environment.CommandLine.IndexOf("/ForceLocalDb", StringComparison.InvariantCultureIgnoreCase) >= 0
					If Not ForceLocalDb Then

						' ' Search for a full SQL Server Version 11.x instance (SQL 2012).
						If String.IsNullOrWhiteSpace(SqlInstance) Then
							' Express is preferred. With "PC\MSSQLSERVER" and "PC\SQLEXPRESS" the
							' result is "PC\SQLEXPRESS", while "PC\MSSQLSERVER" alone is taken as
							' the first entry. The > 0 test needs text before the backslash.
							Dim SqlServer2012Instances As List(Of String) = DatabaseMethods.GetLocalSQLDBInstances(New Version(11, 0))
							If SqlServer2012Instances IsNot Nothing AndAlso SqlServer2012Instances.Any Then
								' ' Prefer an 'Express' version.
								SqlInstance = SqlServer2012Instances.Where(Function(instance) instance.IndexOf("\SQLExpress", StringComparison.InvariantCultureIgnoreCase) > 0).FirstOrDefault
								' ' If there aren't any available express instances, then just use the first instance.
								If String.IsNullOrWhiteSpace(SqlInstance) Then SqlInstance = SqlServer2012Instances.FirstOrDefault
							End If
						End If

						' If no SQL Server instance was found and /AllowLocalDb is absent, the
						' wizard returns CouldNotCreateSQLDatabaseConnectionSettings, which
						' Application_Startup treats as fatal. The collapsed progress window is
						' closed by the Finally block.
						If String.IsNullOrWhiteSpace(SqlInstance) AndAlso Environment.CommandLine.IndexOf("/AllowLocalDb", StringComparison.InvariantCultureIgnoreCase) < 0 Then
							WaitCursor.DisableCursorOverride = True
							ProgressBarWindow.Visibility = Visibility.Collapsed
							MessageBox.Show(DatabaseResources.MicrosoftSQLServerNotFoundOnThisComputerText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
							Return ExitCodesEnum.CouldNotCreateSQLDatabaseConnectionSettings
						End If

					End If

					' LocalDB fallback takes the first instance and adds a prefix, so
					' "MSSQLLocalDB" becomes "(LocalDb)\MSSQLLocalDB". If none is found, an empty
					' server name is saved.
					If String.IsNullOrWhiteSpace(SqlInstance) Then
						Dim LocalDbInstances As List(Of String) = DatabaseMethods.GetLocalDBInstances()
						If LocalDbInstances IsNot Nothing AndAlso LocalDbInstances.Any Then
							SqlInstance = LocalDbInstances.FirstOrDefault
						End If
						If SqlInstance > "" Then SqlInstance = "(LocalDb)\" & SqlInstance
					End If

					Progress.CurrentActionProgress = 100
					Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
					' The instance is written into the shared settings and the profile is saved at
					' once. The database reads that follow use this connection string.
					SharedSettings.FileLocations.SqlConnectionSettings.ServerNameInstance = SqlInstance
					SharedSettings.SaveProfile()
				End If

				' ' Look for existing Myriad Databases.
				Progress.AddAction(DatabaseResources.CheckingForExistingDatabasesEllipsisText)
				Progress.CurrentActionProgress = 0

				' Existing content databases on that server are listed. A Nothing result is
				' treated as an empty list so the Count test below always has a value.
				Dim dbDescriptions As List(Of DatabaseDescription) = Await Databases.ReadAllDatabaseDescriptionsAsync(SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, DatabaseDescription.DatabaseTypeEnum.MyriadMediaEngineContent, Nothing, 2, False)
				If dbDescriptions Is Nothing Then dbDescriptions = New List(Of DatabaseDescription)
				Progress.CurrentActionProgress = 100
				Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success

				' '  Select the default Myriad Database from more than one available.
				Select Case dbDescriptions.Count
					' Zero databases leaves InitialDatabase empty, and the creation step below
					' then runs.
					Case 0
						' ' No databases exist - create new; no need to set the location.
					Case 1
						' ' We found a single Myriad Database; set the location.
						PlayoutSettings.Startup.InitialDatabase = dbDescriptions(0).DBName
					' With several databases the user picks one. An empty pick returns
					' UserCancelled, which Application_Startup does not treat as fatal.
					Case Else
						' ' We found more than one Myriad Database, so prompt the user to select a default.
						ProgressBarWindow.Visibility = Visibility.Hidden
						WaitCursor.DisableCursorOverride = True
						' ' Display the 'Select Database' window.
						PlayoutSettings.Startup.InitialDatabase = SelectDatabaseWindow.Show(SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, DatabaseDescription.DatabaseTypeEnum.MyriadMediaEngineContent, "Select database", Nothing)
						If String.IsNullOrWhiteSpace(PlayoutSettings.Startup.InitialDatabase) Then
							Return ExitCodesEnum.UserCancelled
						End If
						ProgressBarWindow.Visibility = Visibility.Visible
						WaitCursor.DisableCursorOverride = False
				End Select

				' ' Confirm the Station Name.
				Dim NewStationName As String = StationInfo?.StationName
				' The linked station's name is used when present; otherwise the user is asked, and
				' cancelling ends the wizard. The name then feeds the company name, the new
				' database name and its description.
				If String.IsNullOrWhiteSpace(NewStationName) Then
					ProgressBarWindow.Visibility = Visibility.Hidden
					WaitCursor.DisableCursorOverride = True
					If GoodInputbox.Show(DatabaseResources.StationNamePromptText, NewStationName, NewStationName, "Information Request", Nothing) = False Then Return ExitCodesEnum.WizardCancelled
					WaitCursor.DisableCursorOverride = False
					ProgressBarWindow.Visibility = Visibility.Visible
				End If

				' ' Create a new Security database.
				Progress.AddAction(DatabaseResources.CreatingSecurityDatabaseEllipsisText)
				Progress.CurrentActionProgress = 0
				' The security database is opened with AutoCreate, using the shared SQL connection
				' settings. If opening fails, its settings and the administrator are skipped but
				' setup continues.
				Dim DirectoryDatabase As New DirectoryDatabase(ProductInfo)
				DirectoryDatabase.LoadProfile(ProfileName, False)
				DirectoryDatabase.SqlConnectionSettings = SharedSettings.FileLocations.SqlConnectionSettings
				If Await DirectoryDatabase.OpenDatabaseAsync(DirectoryDatabase.DatabaseName, DirectoryDatabase.AutoCreateEnum.Create, False) Then

					' '  Set a few default Security Database settings.
					DirectoryDatabase.DirectorySettings.AllowBlankPasswords = False
					' Blank passwords are refused and email addresses must be unique and can be
					' used to log in. Replication information is stored only when the station was
					' linked by API key.
					DirectoryDatabase.DirectorySettings.AllowLoginViaEmailAddress = True
					DirectoryDatabase.DirectorySettings.PrimaryEmailAddressesMustBeUnique = True
					If NewStationName > "" Then DirectoryDatabase.DirectorySettings.CompanyName = NewStationName
					If APIKey > "" Then
						DirectoryDatabase.DirectorySettings.StoreReplicationInformation = True
					End If
					DirectoryDatabase.WriteSettings(DirectoryDatabase.DirectorySettings)

					Progress.CurrentActionProgress = 100
					Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success

					' ' Create the Administrator Contact.
					Progress.AddAction(DatabaseResources.CreatingAdministratorAccountEllipsisText)
					Progress.CurrentActionProgress = 0
					ProgressBarWindow.Visibility = Visibility.Hidden

					' The administrator is placed in the first group returned for "Admin", if
					' there is one.
					Dim Administrator As New MyriadUser With {
						.Name = "Administrator",
						.LoginName = "Administrator",
						.AllowLogin = True
					}
					Dim Groups As List(Of SecurityGroup) = Await DirectoryDatabase.ReadSecurityGroupsByNameAsync("Admin", True)
					If Groups IsNot Nothing AndAlso Groups.Any Then Administrator.SecurityGroup = Groups.FirstOrDefault.Reference
					WaitCursor.DisableCursorOverride = True

					Dim WriteInitialPasswordWindow As New EditPasswordWindow With {
						.WindowStartupLocation = WindowStartupLocation.CenterScreen,
						.AllowBlankPasswords = DirectoryDatabase.DirectorySettings.AllowBlankPasswords,
						.PromptCaption = DatabaseResources.PasswordForTheLocalAdministratorAccountPromptText
					}
					' The dialog honours AllowBlankPasswords, which is False here. A blank entry
					' stores an empty hash; cancelling leaves PasswordMd5 unset. The contact is
					' written in all three cases.
					If WriteInitialPasswordWindow.ShowDialog() Then
						If String.IsNullOrWhiteSpace(WriteInitialPasswordWindow.NewPasswordBox.Password) Then
							Administrator.PasswordMd5 = String.Empty
						Else
							Administrator.PasswordMd5 = DirectoryShared.CreateMd5Hash(WriteInitialPasswordWindow.NewPasswordBox.Password)
						End If
					End If
					WaitCursor.DisableCursorOverride = False

					Await DirectoryDatabase.WriteContactAsync(Administrator, False)

					ProgressBarWindow.Visibility = Visibility.Visible

					Progress.CurrentActionProgress = 100
					Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
				End If

				' A new content database is created only when no existing one was chosen above.
				If String.IsNullOrWhiteSpace(PlayoutSettings.Startup.InitialDatabase) Then

					' ' Create the Myriad database
					Dim NewDbName As String = SanitiseFilename(NewStationName, "").Replace(" ", "").Trim
					Progress.AddAction(DatabaseResources.CreatingMyriadDatabaseEllipsisText)
					Progress.CurrentActionProgress = 0
					' The name is the sanitised station name with spaces removed, so "Radio One"
					' gives "RadioOne" with the description "Radio One Database". A failure
					' returns CouldNotCreateMyriadDatabase, which is fatal at startup.
					If Not Databases.CreateDatabase(SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, NewDbName, DatabaseDescription.DatabaseTypeEnum.MyriadMediaEngineContent, $"{NewStationName} Database", False) Then
						Append("failed to create Database", DebugMode.Info, DebugIndent.None)
						Return ExitCodesEnum.CouldNotCreateMyriadDatabase
					End If
					Progress.CurrentActionProgress = 50
					' InitialDatabase is set before opening, so it is saved even if the open
					' fails.
					PlayoutSettings.Startup.InitialDatabase = NewDbName
					Dim MyriadDatabase As New MyriadDatabase(Nothing, SharedSettings.FileLocations, Nothing)
					' The replication, station-record and enabler steps run only when the new
					' database opens.
					If Await MyriadDatabase.OpenDatabaseAsync(NewDbName, SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, New OpenDatabaseParams(True, False)) Then
						Progress.CurrentActionProgress = 100
						Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success

						' ' Set up Replication.
						If APIKey > "" AndAlso Not String.IsNullOrWhiteSpace(MyriadAnywhere?.AnywhereCloudSiteName) Then
							' Replication is offered only when the station is linked and has a
							' cloud site name. The address is that site name under a fixed host on
							' port 443. Accepting the dialog enables the remote-playout and
							' replication flags and writes the database settings; otherwise the
							' progress line is marked skipped.
							Progress.AddAction(ReplicationResources.SettingUpReplicationEllipsisText)
							Progress.CurrentActionProgress = 0
							Dim AnywhereAddress = New Stations.Settings.Connections.RemoteDatabaseSettings() With {.ComputerAddress = $"{MyriadAnywhere.AnywhereCloudSiteName}.replication-host.example", .ComputerPort = 443}
							ProgressBarWindow.Visibility = Visibility.Hidden
							WaitCursor.DisableCursorOverride = True
							Dim Result As Boolean? = (New RemoteSystemDetailsWindow(MyriadDatabase, DirectoryDatabase, AnywhereAddress, Nothing) With {.Owner = ProgressBarWindow, .WindowStartupLocation = WindowStartupLocation.CenterScreen}).ShowDialog()
							If Result Then
								MyriadDatabase.DatabaseSettings.Remote.ConnectToRemotePlayout = True
								MyriadDatabase.DatabaseSettings.Remote.StoreReplicationInformation = True
								Await DbCoreShared.WriteDatabaseSettingsAsync(MyriadDatabase, Nothing)
								Progress.CurrentActionProgress = 100
								Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
							Else
								Progress.CurrentActionCaption &= DatabaseResources.SkippedParenthesesText
							End If
							WaitCursor.DisableCursorOverride = False
							ProgressBarWindow.Visibility = Visibility.Visible
						End If

						' ' Create the Site record for this GaldeLio API Key.
						Dim Site As StationInfo = Await MyriadDatabase.ReadStationInfoAsync(0, False)
						' The station record is stamped with the API key, which is empty when
						' unlinked, and written back.
						If Site IsNot Nothing Then
							Site.BRApiKey = APIKey
							MyriadDatabase.WriteStationInfo(Site)

							' ' Read the StationEnablerCode for the current Site.
							Progress.AddAction(DatabaseResources.StationEnablerCodeEllipsisText)
							Progress.CurrentActionProgress = 0
							' When no enabler code exists, the licensing dialog is shown. Skipping
							' it marks the line skipped but does not stop setup.
							Dim StationEnablerCodeInfo As Stations.StationEnablerCodeInfo = Await MyriadDatabase.ReadStationEnablerCodeAsync(Site.StationId, True, True, False)
							If StationEnablerCodeInfo Is Nothing Then
								WaitCursor.DisableCursorOverride = True
								ProgressBarWindow.Visibility = Visibility.Collapsed
								Dim Result As Boolean = Await DbCoreUIShared.ShowStationEnablerLicensingAsync(Nothing, MyriadDatabase, Site.StationId)
								If Result Then
									Progress.CurrentActionProgress = 100
									Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
								Else
									Progress.CurrentActionCaption &= DatabaseResources.SkippedParenthesesText
								End If
								WaitCursor.DisableCursorOverride = False
								ProgressBarWindow.Visibility = Visibility.Visible
							End If

						End If
						' The database is closed and the reference dropped. Settings written
						' through it were already stored.
						MyriadDatabase.CloseDatabase()
					End If
					MyriadDatabase = Nothing
				End If

				' ' Save the profile into the Service.Config file.
				PlayoutSettings.SaveProfile()

				' The management service receives the same InitialDatabase, so it opens the
				' database that was chosen or created here.
				Dim ManagementServiceSettings As New ManagementServiceSettings
				ManagementServiceSettings.LoadProfile(ProfileName)
				ManagementServiceSettings.InitialDatabase = PlayoutSettings.Startup.InitialDatabase
				ManagementServiceSettings.SaveProfile()

				' ' Open the Firewall ports.
				FirewallMethods.RunFirewallConfiguration()
				' The firewall configuration and the RES config tool are run in turn, without
				' checking results.
				FirewallMethods.RunRESConfigTool()

				Progress.AddAction(MediaEngineResources.CreatingMediaEngineSettingsEllipsisText)
				Progress.CurrentActionProgress = 0

				Dim ApplicationType As MediaEngineSettings.LoadProfileAppTypeEnum
				' SoftwareType is ReadOnly and set to MyriadPlaybackAndScheduleServer, so
				' MyriadPlayback is chosen here. The Else branch would pass 0.
				Select Case My.Application.SoftwareType
					Case LocationInfo.SoftwareTypeEnum.MyriadPlaybackAndScheduleServer
						ApplicationType = MyriadMediaEngineCore6.MediaEngineSettings.LoadProfileAppTypeEnum.MyriadPlayback

					Case Else
						ApplicationType = 0
				End Select

				Dim MediaEngineSettings As New MediaEngineSettings
				MediaEngineSettings.LoadProfile(ApplicationType, SharedSettings.ProfileName, Nothing, False)

				Progress.CurrentActionProgress = 100
				Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success

				' ' Create a config file for networking Profile settings.
				Progress.AddAction(DatabaseResources.CheckingForHardwareConnectionsEllipsisText)
				Progress.CurrentActionProgress = 0
				' Hardware setup runs in silent mode. Its Boolean result is not checked, so the
				' wizard returns Success after this.
				Await DoHardwareAutoSetupAsync(True)
                Progress.CurrentActionProgress = 100
                Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success

                Return ExitCodesEnum.Success

			Catch ex As Exception
				ReportError(DatabaseResources.SettingUpMyriadPlayoutErrorText, ex, False)
				Return ExitCodesEnum.WizardCancelled
			Finally
				If Not ProgressBarWindow Is Nothing Then ProgressBarWindow.Close()
			End Try
		End Using
    End Function

    ''' <summary>
    ''' Connects to the local hardware server and lists its devices. It then adds device connections
    ''' and line assignments to PlayoutSettings and saves the profile. It returns the save result,
    ''' or False on a failed connection or an exception.
    ''' </summary>
    Public Async Function DoHardwareAutoSetupAsync(silentMode As Boolean) As Task(Of Boolean)
        Using WaitCursor As New WaitCursor
            Dim hardwareConnection As Connection
            ' The server is localhost port 9180 with a 20-second open timeout. The same address
            ' and port are stored in each device connection added below.
            Dim Server As New ServerInfo With {
                .Address = "localhost",
                .Port = 9180,
                .OpenTimeout = TimeSpan.FromSeconds(20)
            }

            Try
                ' The client name is the upper-cased computer name plus "-TestConnection." and a
                ' new GUID, so each run connects under a different name.
                hardwareConnection = New Connection(Server, $"{My.Computer.Name.ToUpper}-TestConnection." & Guid.NewGuid.ToString, "", "")

                Dim result = Await hardwareConnection.ConnectAsync()
                Select Case result
                    Case HardwareReturnCodeEnum.Success
                        Dim devices As List(Of HardwareDeviceInformation) = Await hardwareConnection.GetDevicesAsync()
                        ' The connection is closed right after listing; everything below works
                        ' only on the device list.
                        Await hardwareConnection.DisconnectAsync()

                        If devices.Count > 0 Then
                            ' Type is a flag set, so lines are tested by bitwise And. deviceInfo
                            ' is the first device with any Record line, and da32Device the first
                            ' with any Play line; both can be the same device.
                            Dim deviceInfo = devices.Where(Function(d) d.Lines.Any(Function(information) (information.Type And HardwareLineTypeEnum.Record) <> 0)).FirstOrDefault()

                            ' ' Always just get the first DA32.
                            Dim da32Device = devices.Where(Function(d) d.Lines.Any(Function(information) (information.Type And HardwareLineTypeEnum.Play) <> 0)).FirstOrDefault()

                            ' added is the connection key that assignments store as
                            ' DeviceConnectionIndex. It is 0 for the record device and becomes 1
                            ' only when the play device is different.
                            Dim added As Integer = 0

                            If deviceInfo IsNot Nothing Then
                                PlayoutSettings.HardwareDeviceConnections.Add(added, New HardwareManagerBase.DeviceConnection With {.Description = deviceInfo.Description, .ServerAddress = Server.Address, .ServerPort = Server.Port, .DeviceConfiguration = deviceInfo, .DeviceReference = deviceInfo.Reference})
                                Dim index As Integer = -1
                                Dim line As HardwareLineInformation = deviceInfo.Lines.Where(
                                    Function(l) (l.Type And HardwareLineTypeEnum.Record) <> 0).FirstOrDefault()
                                If line IsNot Nothing Then
                                    Dim assignment As New HardwareManagerBase.LineAssignment(New OACStatus With {.Display = OACStatus.DisplayEnum.Record})
                                    assignment.Address.DeviceConnectionIndex = added
                                    assignment.Address.LineIndex = line.Index
                                    PlayoutSettings.HardwareLineAssignments.Add(assignment)
                                    index = assignment.Address.LineIndex
                                End If
                                Dim audioAux As HardwareLineInformation = deviceInfo.Lines.Where(
                                    Function(l) l.Index > index AndAlso (l.Type And HardwareLineTypeEnum.Record) <> 0).FirstOrDefault()
                                If audioAux IsNot Nothing Then
                                    Dim assignment As New HardwareManagerBase.LineAssignment(New OACStatus With {.Display = OACStatus.DisplayEnum.Ancillary})
                                    assignment.Address.DeviceConnectionIndex = added
                                    assignment.Address.LineIndex = audioAux.Index
                                    PlayoutSettings.HardwareLineAssignments.Add(assignment)
                                    index = assignment.Address.LineIndex
                                End If
                                Dim acb As HardwareLineInformation = deviceInfo.Lines.Where(
                                    Function(l) l.Index > index AndAlso (l.Type And HardwareLineTypeEnum.Record) <> 0).FirstOrDefault()
                                If acb IsNot Nothing Then
                                    Dim assignment As New HardwareManagerBase.LineAssignment(New MyriadNetworkStatus With {.Display = MyriadNetworkStatus.DisplayEnum.ACBVio})
                                    assignment.Address.DeviceConnectionIndex = added
                                    assignment.Address.LineIndex = acb.Index
                                    PlayoutSettings.HardwareLineAssignments.Add(assignment)
                                    index = assignment.Address.LineIndex
                                End If
                            End If

                            If da32Device IsNot Nothing Then
                                ' A play device that is also the record device reuses connection
                                ' 0. Otherwise it gets its own connection under key 1.
                                If da32Device IsNot deviceInfo Then
                                    added += 1
                                    PlayoutSettings.HardwareDeviceConnections.Add(added,
                                        New HardwareManagerBase.DeviceConnection With {.Description = da32Device.Description, .ServerAddress = Server.Address, .ServerPort = Server.Port, .DeviceConfiguration = da32Device, .DeviceReference = da32Device.Reference})
                                End If
                                Dim lines = da32Device.Lines.Where(Function(l) (l.Type And HardwareLineTypeEnum.Play) <> 0).ToList
                                ' Play lines already assigned on this connection are removed
                                ' first, so a shared line that is both Record and Play is not
                                ' assigned twice. The first remaining line gets a control
                                ' assignment with the Ignore action.
                                lines.RemoveAll(Function(information) PlayoutSettings.HardwareLineAssignments.Any(Function(assignment) assignment.Address.DeviceConnectionIndex = added And assignment.Address.LineIndex = information.Index))
                                Dim line As HardwareLineInformation = lines.FirstOrDefault
                                If line IsNot Nothing Then
                                    Dim assignment As New HardwareManagerBase.LineAssignment(New MyriadNetworkControl With {.Action = MyriadNetworkControl.ActionEnum.Ignore})
                                    assignment.Address.DeviceConnectionIndex = added
                                    assignment.Address.LineIndex = line.Index
                                    PlayoutSettings.HardwareLineAssignments.Add(assignment)
                                    Dim index As Integer = assignment.Address.LineIndex
                                End If

                            End If
                        End If

                        ' The profile is saved even when the device list was empty and nothing was
                        ' added.
                        hardwareConnection = Nothing
                        Return PlayoutSettings.SaveProfile()

                    Case Else
                        WaitCursor.DisableCursorOverride = True
                        ' A non-success connect code is reported with the address, the port and
                        ' the code's description. silentMode is passed through to ReportError.
                        ReportError(Me, String.Format(DatabaseResources.ConnectingToHardwareServerToGetDevicesErrorText, Server.Address, Server.Port), EnumDescription(result), silentMode)
                        Return False
                End Select

            Catch ex As Exception
                WaitCursor.DisableCursorOverride = True
                ReportError(Me, String.Format(DatabaseResources.ConnectingToHardwareServerToGetDevicesErrorText, Server.Address, Server.Port), ex, silentMode, True)
                Return False
            End Try
        End Using
    End Function

End Class
