Imports System.ComponentModel
Imports System.Drawing
Imports System.Net
Imports System.Reflection
Imports System.Windows
Imports NetSparkleUpdater
Imports NetSparkleUpdater.AssemblyAccessors
Imports NetSparkleUpdater.Enums
Imports NetSparkleUpdater.Interfaces
Imports NetSparkleUpdater.SignatureVerifiers
Imports NetSparkleUpdater.UI.WPF
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Updates
Imports GaldeLio.Common6.UI
Imports GaldeLio.Common6.UI.TelerikMethods
Imports GaldeLio.MyriadServiceSettings6.My.Resources
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports GaldeLio.MyriadPlayoutCore6

Partial Public Class Application

	''' <summary>
	''' Rebuilds the NetSparkle updater from PlayoutSettings.Updates, disposing any earlier handler
	''' first so the method can be called again. If updates are disabled, SparkleHandler is left as
	''' Nothing.
	''' </summary>
	Friend Async Function SetupUpdateHandlerAsync() As Task
		' ' Initialise updates.
		If SparkleHandler IsNot Nothing Then
			SparkleHandler.Dispose()
			SparkleHandler = Nothing
		End If
		Dim UpdateSettings As MyriadUpdateSettings = PlayoutSettings.Updates
		If Not UpdateSettings.Settings.IsEnabled Then Exit Function
		Try
			Dim appCastURL As String = UpdateSettings.Settings.GetAppCastUrl("<APPCAST-PRODUCT-ID>")

			' Appcast signatures are checked with DSA where possible, using the named public key
			' file. Update state is kept in the registry through SparkleBRRegistryConfiguration.
			SparkleHandler = New SparkleUpdater(appCastURL, New DSAChecker(SecurityMode.UseIfPossible, Nothing, "NetSparkle_DSA.pub")) _
			With {
				.Configuration = New SparkleBRRegistryConfiguration(Nothing)
			}

			' The icon comes from the entry assembly's file and is disposed once the UI factory
			' has been built from it.
			Dim appIcon As Icon = Icon.ExtractAssociatedIcon(Assembly.GetEntryAssembly().ManifestModule.FullyQualifiedName)
			Using appIcon
				Dim uiFactory = New UIFactory(IconUtilities.ToImageSource(appIcon))
				' In the dark theme each update window is recoloured and brought to the front;
				' activation errors are ignored.
				If TelerikMethods.Current.IsDarkTheme = True Then
					uiFactory.ProcessWindowAfterInit = Sub(win As Window, factory As UIFactory)
														   MediaEngCoreUIShared.SetWindowColors(win)
														   Try
															   win.Activate()
															   win.Focus()
														   Catch
														   End Try
													   End Sub
				End If

				SparkleHandler.UIFactory = uiFactory
			End Using

			' Update UI is not forced onto the main thread, and update downloads use TLS 1.2.
			SparkleHandler.ShowsUIOnMainThread = False
			SparkleHandler.SecurityProtocolType = SecurityProtocolType.Tls12

			' The first time through, alpha and beta are switched on only to build a URL that
			' covers every track, so the running version can be found wherever it was published.
			' If it is found only in beta, IncludeBeta becomes True, IncludeAlpha stays False and
			' CheckFrequency is raised to at least InitialOnly; a stable version changes nothing.
			' The settings are then saved and the URL rebuilt.
			If Not UpdateSettings.IsSettingsConfigured Then
				UpdateSettings.Settings.IncludeAlpha = True
				UpdateSettings.Settings.IncludeBeta = True
				SparkleHandler.AppCastUrl = UpdateSettings.Settings.GetAppCastUrl("<APPCAST-PRODUCT-ID>")
				UpdateSettings.Settings.IncludeAlpha = False
				UpdateSettings.Settings.IncludeBeta = False

				Dim Result As NetSparkleHelper.CheckTrackResultEnum = Await NetSparkleHelper.CheckForCurrentVersionTrackInAppCast(My.Application.Info.Version, SparkleHandler)
				If Result <> NetSparkleHelper.CheckTrackResultEnum.Stable Then
					If UpdateSettings.Settings.CheckFrequency < CheckFrequencyEnum.InitialOnly Then
						UpdateSettings.Settings.CheckFrequency = CheckFrequencyEnum.InitialOnly
					End If
					UpdateSettings.Settings.IncludeAlpha = Result = NetSparkleHelper.CheckTrackResultEnum.Alpha
					UpdateSettings.Settings.IncludeBeta = Result = NetSparkleHelper.CheckTrackResultEnum.Beta
				End If
				PlayoutSettings.SaveProfile()
				SparkleHandler.AppCastUrl = UpdateSettings.Settings.GetAppCastUrl("<APPCAST-PRODUCT-ID>")
			End If

			' Only InitialOnly triggers a check here: a quiet check that shows the update UI only
			' when an update is available. Never and all other frequencies do nothing in this
			' method.
			Select Case UpdateSettings.Settings.CheckFrequency
				Case CheckFrequencyEnum.Never

				Case CheckFrequencyEnum.InitialOnly
					Dim Result As UpdateInfo = Await SparkleHandler.CheckForUpdatesQuietly(False)
					If Result.Status = UpdateStatus.UpdateAvailable Then
						SparkleHandler.ShowUpdateNeededUI(False)
					End If
				Case Else

			End Select

		Catch Ex As Exception
			' Errors are reported and not rethrown, so startup continues without updates.
			ReportError(String.Format(GeneralResources.CheckingTheUpdatesServerForAnyUpdatesForValueText, My.Application.Info.ProductName), Ex, False)
		End Try
	End Function

	''' <summary>
	''' Records a metric when the updater is about to exit the application to install an update.
	''' </summary>
	Private Async Function SparkleHandler_PreparingToExitAsync(sender As Object, e As CancelEventArgs) As Task Handles SparkleHandler.PreparingToExitAsync
		AppMetrics.TrackEvent("ExitForAutomaticUpdate")
		Await Task.CompletedTask
	End Function

End Class
