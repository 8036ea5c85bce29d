Imports System.ComponentModel
Imports System.Environment
Imports System.IO
Imports System.Windows
Imports Microsoft.Web.WebView2.Core
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Common6.UI.TelerikMethods
Imports GaldeLio.Directory6
Imports GaldeLio.Directory6.UI
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.Licensing6
Imports GaldeLio.MyriadServiceSettings6.My.Resources
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.Publishing6
Imports GaldeLio.Publishing6.UI
Imports Microsoft.Win32
Imports NetSparkleUpdater
Imports NetSparkleUpdater.AssemblyAccessors
Imports NetSparkleUpdater.Enums
Imports NetSparkleUpdater.UI.WPF
Imports Telerik.Windows.Controls

Partial Public Class Application

	''' <summary>
	''' Passed to the LicenseManager constructor in StartApplicationAsync.
	''' </summary>
	Private Const LIDETAILS As String = "XquspnMMpxihBoYTZ+VJXvzsp9pPozec8CMHXQCx7xg3GWsqrwnrnqHiIOsHaskEbFMndRasrouMbwP71MlcfPn+/KIG0Ymdpb48vmOczWaAnVZw53YpdVmZWhf3VV4gL3RHVNlSK1/dU/sjtacJjUmyFImbMn3oDctD7S2c4XXIb+U5GC8adDkGE4kHszozX11j1HfcxXJ0LNU8Vq7P6q/WoTR+piwA2nrAI2vL6Xq8DK0pafNIWJXMG7xvYjiqnxzXgsipkg7zdPJ2A/k2W5H4rbJlNKoTfLDmLQdAGxKGZEH/ViMUAsBDfsSYbLyN/HhvtAqY9MNtYezXLNbfDlPrxR1T548J41bvF/6mlz3xjT4VAMm1Xa+8THFZNpQ0vvPDot3GxHF22Z0TMpksBb6doiX8ZuvjLkMnMNy39ZwWM4z1uNEgPw9t9FPybN2QaiHLQwMk+fnsDuyuHfoE4mJGHeskQq4Mub8G71k3yPytyO5U0btA/3tw5NRn+9W4nwTvt6A69jCbFWcY29ej/MVwRF1dwWAOai+CcBRX7vPdG/SovF5DnH1gUGnuEIMeRNvejZ2WgCR+T6Hxp7zw0yTZ0AsXMbB4q/jlKOzDtVk9+7ENZb7557T0ZRVGhfln0QiGJ1VW7SIs1/aiF9trUKK27QbOkUAiwmT7KPja/tzt0KROLw4Uy1vlcWoymAAfMmPqJLJ9UFDsgOTaUG6nPB4hg80WgRuUwGZC+h6bWsLBl9mG5cK9fO1+bDi+L2tMHkC9Dk06tmJoOl9CywVEJ15VB5UJFzQYsVg4707cKRnkJxlnnDty4l7Y4qmi79oPRhjHYqHsd+XwYXeh8CqnS7MmYkmkq9DoiT8/5h5Ic9viWHr8yfXZo9qB8v6mD9hcqymyWLKfHFj17osDFdYkVsqBEKKExSZ2T/LhwLgGGht9CQlVm1X0b5SzKRTNiMfcxIbMc2RzuyfY0Ez7vorw7DTcp4lBUKIN3HIMEO9cpqW9nFkDU6S5OgqSB48XjJtv8xl6mYOOd9nGg1m/6ikf8kTrbFHUImDz//1Uro/3LxwSlVlgltkWQgNHrA9mZfmMLXWEA+ghx+jDUIe+fJXwew14xLtrlQ7SI/DtlBWtKVskMcZUVFNDYfsN+bEEctUhD1wDHEjcJbxqIIsRYo2OmAPudbn+otf38A7H3NhVjyAho8zHclrRF5tyvvf/mo2Q9tuYxH3jM6iTyXPbO86iHsDiEsZY5tJlydCAp3+5N3ZPWsK3QGk+QgJI/CLrw5uEVL2U8cNms7V0ozxG1xad1NlETRGxtl60M6VyTavgG0fw7TEFslNoJO8tqqJ0OzYT/3FU1fQ02aYOeJ5/rjyA3MBu5N2fDEA1yjOZm7caonzNIPVcZW8+EuqtaY7WmUmuoeYInFXVAFfPOqqQPLCcYlbx0CARks/+SvdkW5U+1K0tlGNElmNfJceZMXGbeO+QtSa3WwD5RNrVcNvFfTeV3B3ckjhTIVowfkAP2QORNr16G8tuxiQ/J+K2TSfcqW67oTK+cohh2fnyfhbpdglJp+E5IY8qJG1tlP0IL2enHiiJrJICiVaXSy2Obj0xZux6V0izmuz+j3Ilf0ngUjjaFzftdqKphLQPiIT433dFvBH6fcZVQaHQX1eZlbqcL0XS+mjjeGgWy/eFsbF5tRN0fuGAYcSc1pU9BTKPrwXORxj0XcV19WPRUrXjJ00/2YHOmHByLZpqrE8FfajHvM7KMLpyAzzKAatLzqVf1kwE4E0vtgayVOHR6mzqJUBrgW49ZKgffqXjmdNlzsbbYFzZIU1bgGul2MXUnueeR9kiWnJkSUXIRXNBLMrHGsLzQnm0xQrRDG/p4mMlliJDlSLZrh7RjTF2wdeRxD4W5XD4JVdEla3b4JbBkFabUGeHPBYqoL/Kx2EMpgLIAzFhcywC/VjQaz5xgvQuul3+/4YMMCOwmLo/iKC96mN+gRkIkpTUFElkaGIncat490IEl0HYAe6gBqhCP6NI2+/T5sCl45h3oM1ZreubiDk6YUOoYuMdwwHPWWgLAHXkC/nEEvRhcRapFTbiPCBSJU/w0kyzApOiSbaeu9Xx4L6hCvKKgssfDXDX4dsIfkK0VDfrb1piwK+dz6mJSbUBiq6voAcZeNWIju+cNsWo9RFeMpRiLpu/OhUWgfZHz2zJPm53a1QDPyrhF5Zazz/xBLfvHaZGdQuPCxU6dkQtmtj17QLvjXtQrziTzA6a5oHOaY/QlFMbYiMbGUxLJrPFULu8sX/dUuCKjwxEaPDW5eMBMaP3RqMPeD7YbRrAb7G2xXjLfMpAed2cJD1xYkNa1KtcQQsWRyyxsU8zPOYnp1PK29Bze6lB9mQBsTm3yeBVUGkXBkMLfeEJ85b2G4wUoTVX5qn4xYvBRMkXIrXgSOUNlox3nB0nAqdXjDfK4ENh3TCLyNLZmz5eYqPiATwMCtaOPAoZdolQqVD7Rb7Uw+a8nCMOcBhCAnNPHwqDHnm1fgA5O93SsJqyzf/XL3t6Ci2dUyY+mDEAkgtBkdQSvzwZ+qTNoLG6uC//JaExXPYEyW4tlkgb1ACTXJ0oCYYIRxXnO4dAmx8jf+LzDMXPeRSiJfbhS33h/ZYXNtVhD2ABaxtxje7apyXl5iBhDmKqPZq8ap6IxXxIP8sjxtA6z3MMzYOn3ZsNAh8jA1W3BaTpbqqlxTd0Bsm00eZClwpoP5butsXsRf3fZ7AmB5QsQR/achRyDTIY51Yf4zs5hxgLU5wzYPJg40DLlTzCIdRdrjLTCw8DmBx3hdz0JFnGWgi5Z9Jd62Llj1XnMyleD8Zk5TaxgpUrbwqDr2MwC16FPOfSzi8OVyaH2980+cNf2CHPrz42zSqXhHkZddFlzr1Un4PbcKv6R3BZm52a+BDyu3qiUbYW/AdigMFI0GQ/cezokss3VqyreHGEvkiweVQWLVfPBXvAAdBzb4rLXoTyR2LsK/XNGXNgEA6yOj/R/fXdJvN0RPgo4MWD3QQv06p67NvoZO27ZogENEjdmuVee4NssmeYsD8uPjNKTOBA//udppQmCg8QuiUjcY68uyctcvZE8XyE4BpYgpn88EwFQg4WxiQHEVpTAPsAmPH1SHjxnfaT8/SkXPcHvbuFaUWGpMrLZys1CdHFh4/oJrFkKu64LdI3hgolWJnNvijb2DIZAf+QQsGbQWsOeGWIlj8aIi8RkSCMEsB8O3CVLpegRB4cdJCq77HSD19RNTkIHvMT1zp5+hFTJ/J6e4xyRiS8DVHLmgPssfsQ6C2fn+V8VWRFtfBhloBlfpPuxFMQFu/JpUVCSJ4wGLtHbCiE6T8kEsqzRRLgkK+FeDkWnYp9Bk4/RrPLP2GZYoLmG0WAAnm1Fo9aFcwbaCpdloIE+4Ww4EdqX6ZuP3UMP5Ka6MWcOR8XXTJVbn3QncJdZqCq4STKKT0bVxo6QLetw7esZSoytfvk5RZtHkNxU5U+ncDwWcPoivFJnQYIK5XhXYrU/EAlLkdiAibRYln3627X1pwhBEE2/agoIrt1zjb+8GG72eO3L9LMQpq9Sjmx2tyN/d+N00IvtVi4ienkBtNMSncO4osEl6sGbHWJmLOyiwPOeXO/eK44PU+GLXGpeVyokBT9QIouM/WS9iHCBvHIm0i00wDA5jAu3+0lsFlX+ZwSEA4VJLXI9La+2eCP3emnmABvg+jJUHHt8xyAB6ZYwVhD4NnKuiFcCKpvs/cDILnvmGTew5jP22+lgeY5LtQER4Ds53BV7y+m1wOqTOSj2A/Eq3JLDtQNTsrgYwmTkyxX6uBG8jzCz8t5X4HUielMpA=="
	''' <summary>
	''' Declared WithEvents so LicenseInstalled is handled below. It is assigned once licensing
	''' completes in StartApplicationAsync.
	''' </summary>
	Private WithEvents _LicenseManager As Licensing6.LicenseManager

	Friend ReadOnly Property LicenseManager As Licensing6.LicenseManager
		Get
			Return _LicenseManager
		End Get
	End Property

	''' <summary>
	''' The first character of the features code picks both the license-type text and the feature
	''' text. A missing or empty code falls to Case Else, which separates evaluation licenses from
	''' no license.
	''' </summary>
	Private Sub RequestFeaturesCodeFeaturesHandler(ByVal sender As Object, ByVal e As RequestFeaturesEventArgs)
		' ' Place code to generate feature list text from custom feature codes in here.
		With e
			Dim FeaturesCode As String = If(.FeaturesCode, ""), ProductFeaturesText As String = ""
			Select Case Left(FeaturesCode, 1)
				Case "F"
					ProductFeaturesText = DatabaseResources.MyriadPlayoutFullLicenseText
				Case "A"
					ProductFeaturesText = DatabaseResources.MyriadPlayoutAdminLicenseText
				Case "L"
					ProductFeaturesText = DatabaseResources.MyriadPlayoutLiteLicenseText
				Case "S"
					ProductFeaturesText = DatabaseResources.MyriadScheduleLicenseText
				Case Else
					If .LicenseType = LicenseTypeEnum.EvaluationLicense Then
						' '  Evaluation license.
						ProductFeaturesText = DatabaseResources.MyriadPlayoutFullEvaluationLicenseText
					End If
			End Select
			.LicenseTypeInfo = ProductFeaturesText
			Select Case Left(FeaturesCode, 1)
				Case "F"
					' "F,qcount=3,scount=2" gives QCount 3 and SCount 2, so the playback text is
					' the station prefix for 3, then ", " with the split text for 2, then ")". A
					' bare "F" keeps the defaults of 1 and 0, which leaves the playback text
					' empty.
					Dim QCount As Integer = 1, SCount As Integer = 0 ' ' 1 playback queue as default.
					Dim FeatureList() As String = FeaturesCode.Split(","c)
					For Each Feature As String In FeatureList
						If Feature.StartsWith("qcount=", StringComparison.InvariantCultureIgnoreCase) Then
							' Both prefixes are 7 characters long. A value that does not parse
							' sets the count to 0.
							Integer.TryParse(Feature.Substring(7), QCount)
						ElseIf Feature.StartsWith("scount=", StringComparison.InvariantCultureIgnoreCase) Then
							Integer.TryParse(Feature.Substring(7), SCount)
						End If
					Next
					Dim PlaybackText As String = ""
					If QCount > 1 Or SCount > 0 Then
						PlaybackText = PlaybackText & String.Format(DatabaseResources.ValueStationPlaybackPrefixText, QCount)
						If SCount > 0 Then PlaybackText &= ", " & String.Format(DatabaseResources.ValueSplitPlaybackText, SCount)
						PlaybackText = PlaybackText & ")"
					End If
					.Features = String.Format(DatabaseResources.LogEditingPlayback0OnAirControlSegueEditorSmartinfoText, PlaybackText)
				Case "A"
					.Features = DatabaseResources.LogEditingNoPlaybackSegueEditorSmartinfoText
				Case "L"
					.Features = DatabaseResources.SmartinfoDoesNotIncludeLogEditingOrPlaybackText
				Case "S"
					.Features = DatabaseResources.MyriadScheduleApplicationOnlyCannotUseMyriadPlayoutText
				Case Else
					If .LicenseType = LicenseTypeEnum.EvaluationLicense Then
						.Features = String.Format(DatabaseResources.EvaluationLicense0EvaluationFeaturesEnabledText, vbNewLine)
					Else
						.Features = String.Format(DatabaseResources.NoLicenseFound0AllLicensedFeaturesDisabledText, vbNewLine)
					End If
			End Select
			' ",AP" must come after at least one character. "F,AP" appends the autoplayer text,
			' but a code that begins with ",AP" does not.
			If FeaturesCode.IndexOf(",AP", StringComparison.InvariantCultureIgnoreCase) > 0 Then .Features = .Features & vbNewLine & DatabaseResources.AutoplayerFeaturesEnabledText
		End With
	End Sub

	Private Sub _LicenseManager_LicenseInstalled(ByVal sender As Object, ByVal e As LicenseInstalledEventArgs) Handles _LicenseManager.LicenseInstalled
		' When a license is installed, its support-expired suppression time is copied into
		' PlayoutSettingsCore.
		If _LicenseManager IsNot Nothing Then PlayoutSettingsCore.SuppressSupportExpiredWarningUntilUtc = _LicenseManager.SuppressSupportExpiredWarningUntilUtc
	End Sub

	''' <summary>
	''' Fixed at MyriadPlaybackAndScheduleServer. It selects the PlayoutSettings type and the
	''' media-engine application type during setup.
	''' </summary>
	Friend ReadOnly Property SoftwareType As LocationInfo.SoftwareTypeEnum = LocationInfo.SoftwareTypeEnum.MyriadPlaybackAndScheduleServer

	Friend Property ProfileName As String

	Friend Property PlayoutSettings As PlayoutSettings

	Friend Property SharedSettings As SharedSettings

	Public Const MYRIAD_DIRECTORY_APPNAME As String = "Myriad Playout v6"
	''' <summary>
	''' Identifies this application to the DirectoryDatabase opened during automatic setup.
	''' </summary>
	Friend ReadOnly ProductInfo As New Directory6.ProductInfo("PlayoutSettings", "SETUP", MYRIAD_DIRECTORY_APPNAME, LICENSE_PRODUCTID)

	Friend Const LICENSE_PRODUCTID As Integer = 10105
	Public ReadOnly LicensedAppDetails As New LicensedAppDetails With {.AppProductId = LICENSE_PRODUCTID, .ApplicationTitle = My.Application.Info.Title, .AppAssemblyName = My.Application.Info.AssemblyName}

	Friend CmdLineSilent As Boolean = False

	Friend AppMetrics As New Metrics(Me, False)
	Private Const APPINSIGHTS_CONNECTIONSTRING As String = "<APPLICATION-INSIGHTS-CONNECTION-STRING>"
	Private Const RAYGUN_API_KEY As String = "<RAYGUN-API-KEY>"

	Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
		MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "", GeneralResources.ClosingText)
		' Runs ShutdownApplication unless it has already run, for example on the update-close
		' path.
		If Not _IsShutdown Then ShutdownApplication()
	End Sub

#Region "Shutdown Procedures"

	Private _IsShutdown As Boolean

	''' <summary>
	''' _IsShutdown makes this run only once. It saves user settings, ignoring failures, closes the
	''' main window and logs the final line. It flushes async logs last so that line is written.
	''' </summary>
	Friend Sub ShutdownApplication()
		EnterMethod2(DebugMode.Info, "")
		If _IsShutdown Then
			ExitMethod2(DebugMode.Info, "Already shutdown")
			Exit Sub
		End If
		_IsShutdown = True
	
		' ' Save the settings.
		Try
			My.Settings.Save()
		Catch ex As Exception

		End Try
	
		' ' Shutdown this application.
		MainWindow?.Close()
	
		MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "", GeneralResources.ClosedFinalTidyupCompleteText)

		ExitMethod2(DebugMode.Info, "")
		FlushAsyncLogs()

	End Sub

#End Region 'Shutdown Procedures

#Region "GaldeLio integration"


	Private Const BR_LOGIN_URL As String = "https://login.station-portal.example/station/n/login/myriad?setup=1&reauth=1"
	Private Const BR_TOKEN_URL As String = "myriad6://setStationAPIKey/"

	''' <summary>
	''' Opens the station portal login in a modal WebView2 window and returns the API key it
	''' supplies, or Nothing if the window closes without one.
	''' </summary>
	Private Function GetGaldeLioApiKey() As String
		Dim windowParams = New WebBrowserWindowParams With {
			.IsInPrivateModeEnabled = False,
			.BrowserTempFolder = Path.GetTempPath,
			.WindowSize = New System.Windows.Size(670, 470),
			.CanResize = False,
			.CentreOverElement = Nothing,
			.AllowScripts = False,
			.AllowPopups = False,
			.ShowOkCancelButtons = False,
			.ShowHeader = True,
			.HeaderText = "Connecting to GaldeLio...",
			.WindowText = "Login to GaldeLio"
		}
		Dim browserWindow = New WebBrowserWindow(windowParams) With {.Owner = Nothing}
		Dim key As String = Nothing
		Dim haveKey As Boolean
		AddHandler browserWindow.OnCoreWebView2InitializationCompleted,
			Sub(args As CoreWebView2InitializationCompletedEventArgs, settings As CoreWebView2Settings)
				' Context menus, dev tools, accelerator keys, zoom and password saving are turned
				' off, while scripts stay enabled for the login page.
				With browserWindow.Browser.CoreWebView2.Settings
					.AreDefaultContextMenusEnabled = False
					.AreDefaultScriptDialogsEnabled = False
					.AreBrowserAcceleratorKeysEnabled = False
					.AreDevToolsEnabled = False
					.IsZoomControlEnabled = False
					.AreHostObjectsAllowed = True
					.IsPasswordAutosaveEnabled = False
					.IsScriptEnabled = True
				End With
				Dim params = New WebBrowserWindowNavigationParams With {
					.NavigationType = WebBrowserWindowNavigationParams.NavigationTypeEnum.NavigateToUri,
					.NavigationUri = New Uri(BR_LOGIN_URL)
				}
				browserWindow.Navigate(params)
			End Sub
		AddHandler browserWindow.OnCoreWebView2InitializationFailed,
			Sub(exception As Exception)
				' If WebView2 cannot start, the window closes and the error is reported. The key
				' stays Nothing, which the caller treats as cancel.
				browserWindow.Close()
				ReportError("creating the WebView2 browser to navigate to GaldeLio", exception, False)
			End Sub
		AddHandler browserWindow.OnNavigating,
			Sub(args As CoreWebView2NavigationStartingEventArgs)
				' The portal finishes by navigating to the custom-scheme prefix in BR_TOKEN_URL.
				' The key is the text after that prefix, and closing the window ends ShowDialog.
				If args.Uri.StartsWith(BR_TOKEN_URL, StringComparison.InvariantCultureIgnoreCase) Then
					key = args.Uri.Substring(BR_TOKEN_URL.Length)
					haveKey = True
					browserWindow.Close()
				End If
			End Sub
		AddHandler browserWindow.OnNavigated,
			Sub(uri As Uri, args As CoreWebView2NavigationCompletedEventArgs)
				' After the first completed navigation, ShowHeader is cleared in the window
				' parameters.
				windowParams.ShowHeader = False
			End Sub
		browserWindow.ShowDialog()
		Return key
	End Function


#End Region 'GaldeLio integration

#Region "NetSparkle - AutoUpdate Support for this app"

	Private _ExitInProgress As Boolean

	Public Property ExitInProgress As Boolean
		Get
			Return _ExitInProgress
		End Get
		Friend Set(value As Boolean)
			' The stored value is written only when it differs from the new one.
			If Not _ExitInProgress.Equals(value) Then
				_ExitInProgress = value
			End If
		End Set
	End Property

	Friend WithEvents SparkleHandler As SparkleUpdater

	Private Sub SparkleHandler_PreparingToExit(sender As Object, e As CancelEventArgs) Handles SparkleHandler.PreparingToExit
		AppMetrics.TrackEvent("ExitForAutomaticUpdate")
	End Sub

	''' <summary>
	''' The order matters: the flag is set, the main window is closed on the UI thread, and settings
	''' are saved through ShutdownApplication. Shutdown always runs in the Finally block, even if
	''' those steps throw.
	''' </summary>
	Private Sub SparkleHandler_CloseApplication() Handles SparkleHandler.CloseApplication
		' ' This section executed when calling - SparkleHandler.InstallUpdate();

		' ' Ensure the app exit code is not 'crash'.
		ExitInProgress = True

		Try
			' ' Shutdown the application, using the UI thread.
			DispatchService.Invoke(Sub() MainWindow.Close())

			' ' Save settings, etc.
			ShutdownApplication()

		Catch ex As Exception
		Finally

			' ' Immediately Shutdown the UI and the application.
			Shutdown()
		End Try

	End Sub

	Private Class SparkleBRRegistryConfiguration
		Inherits NetSparkleUpdater.Configurations.RegistryConfiguration
		Public Sub New(referenceAssembly As String)
			MyBase.New(New AssemblyReflectionAccessor(referenceAssembly))
		End Sub
		''' <summary>
		''' Update state is kept under the shared HKCU key, in its AutoUpdate subkey.
		''' </summary>
		Public Overrides Function BuildRegistryPath() As String
            Return PlayoutSettingsCore.SharedHkcuRegistryKey & "\AutoUpdate"
		End Function
	End Class

#End Region ' NetSparkle

End Class
