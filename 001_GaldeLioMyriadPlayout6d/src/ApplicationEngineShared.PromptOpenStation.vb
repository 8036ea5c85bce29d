' Decides which stations the playout application opens, at startup or on a session change, and
' opens them, returning True if at least one opened. PromptOpenStationAsync first refuses while a
' QAE on the active station is running, then fills a queue of station and media engine pairs from
' a forced station id, the multi-station settings, the /StationId command-line switch or the last
' used station, applying licence limits per station type. When multi-station is off and the
' licence allows only splits, multi-station is switched on and the profile saved before the queue
' is built. The queue is opened in station type then id order, and split managers report their
' split groups if a split station opened. The class is compiled only when PlayoutForNDI is not
' True.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Web.Http
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.ApplicationSettings
Imports GaldeLio.General3.Pssa
Imports GaldeLio.HardCoreClient6.Commands
Imports GaldeLio.HardCoreClient6.Remoting
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayout6d.My.Resources
Imports GaldeLio.MyriadMediaEngineCore6
#If Not PlayoutForNDI = True Then
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadPlayoutCore6.Licensing
Imports Microsoft.AspNet.SignalR.Client
Imports Microsoft.Owin.Hosting
Imports MyriadCoreGrpc

Partial Public Class Application
    Inherits System.Windows.Application

#Region "Methods"

    ''' <summary>
    ''' reason selects the startup-only logic, a negative forceStationId means no forced station,
    ''' and silentMode suppresses message boxes and is passed on to error reporting and station
    ''' reads.
    ''' </summary>
    Friend Async Function PromptOpenStationAsync(ByVal reason As LoginReasonEnum, ByVal forceStationId As Integer, ByVal silentMode As Boolean) As Task(Of Boolean)

        ___BRDebug.EnterMethod2(DebugMode.Playout, "")

        Dim app = My.MyWpfExtension.Application

        'Deal with QAE
        Dim activeStation = My.MyWpfExtension.Application?.ActiveStations.Values.FirstOrDefault()
        ' Only the first active station is inspected, and this refusal happens before
        ' IsSelectingStationProcessActive is set, so there is no flag to clear.
        If Not activeStation?.Qae?.QaeState Is Nothing AndAlso (activeStation.Qae?.QaeState.IsRunning = True) Then
            'Don't allow session change if station is Active and QAE is Active
            ___BRDebug.ExitMethod2(DebugMode.Playout, "QAE Active, change refused")
            Return False
        End If

        ' Each entry pairs a station with the engine that will play it: the application's own
        ' engine for shared or single-station use, or a newly created dedicated engine.
        Dim stationQueue As New List(Of Tuple(Of StationInfo, MediaEngine))

        Dim myDB = app.MyriadDatabase
        ' Stays True while stations are being selected; the later return paths set it back to
        ' False before leaving.
        app.IsSelectingStationProcessActive = True

        ' tag AppmetricTrackEvent
        app.AppMetrics.TrackEvent(eventName:="PromptOpenStation", properties:=Metrics.GetPropertiesFromPairsArray({"reason", reason.ToString()}))

        ' If the user ran Myriad with a StationId=## on the command line, get that station added to the lsit
        If forceStationId >= 0 AndAlso Not app.PlayoutSettings.MultiStationEnabled Then
            ' The forced id is used only in single-station mode; any exception from the lookup is
            ' swallowed, so the station simply is not queued.
            Try

                Dim foundStation = myDB.Stations(forceStationId)
                If foundStation IsNot Nothing Then
                    stationQueue.Add(New Tuple(Of StationInfo, MediaEngine)(foundStation, Me.MediaEngine))
                End If

            Catch ex As Exception
                'failed
            End Try
        End If

        ' BALANCE SETTINGS / STATIONS
        ' What is the State of this specific Installation and if necessary reconfigure the MultiStationEnabled setting
        If reason = LoginReasonEnum.Startup Then

            ' Multi-station is off and the licence grants no QAE seats but at least one split
            ' seat.
            If app.PlayoutSettings.MultiStationEnabled = False AndAlso Me.AllowedFeatures.MaximumNumberQae = 0 AndAlso Me.AllowedFeatures.MaximumNumberSplits > 0 Then

                ' This installation only has SPLIT LICENSE WILL activate MultiStation if not already and then change to a Split Station in the list

                ' Get the first split station from the stations list and add it to a list
                Dim availableStations = myDB.Stations.Values.Where(Function(s) s.StationType = StationInfo.StationTypeEnum.Split AndAlso s.IsEnabled = True).ToList

                ' With no enabled split station the method ends here and the multi-station
                ' settings stay unchanged.
                If availableStations.Count = 0 Then

                    ' There are no Split Stations
                    If silentMode = False Then
#If PlayoutForRadioTime = False Then
                        MessageBox.Show(PlayoutStringResources.YourLicenseOnlyAllowsSplitLicensesThereAreNoSplitStationsCurrentlyInYourDatabaseText, getApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
#End If
                    End If
                    Console.WriteLine(PlayoutStringResources.CannotOpenSplitStationNoSplitStationsInDatabaseText)
                    app.IsSelectingStationProcessActive = False
                    ___BRDebug.ExitMethod2(DebugMode.Playout, "No Split Stations")
                    Return False
                End If

                If silentMode = False Then
#If PlayoutForRadioTime = False Then
                    MessageBox.Show(PlayoutStringResources.YourLicenseOnlyAllowsSplitLicensesSoMyriadWillNowAutomaticallySwitchIntoMultiStationModeText, getApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
#End If
                End If

                ' Saving the profile means later startups find multi-station on with a station
                ' listed and take the multi-station branch directly.
                app.PlayoutSettings.MultiStationEnabled = True

                ' Only the first enabled split station is registered, with its own dedicated
                ' engine.
                app.PlayoutSettings.MultiStation.Stations.Add(New MultiStation.MultiStationSettings With {.MediaEngineMode = MultiStation.MediaEngineModeEnum.Dedicated, .StationId = availableStations.First.StationId})
                app.PlayoutSettings.SaveProfile()


            End If

            ' GET STATIONS NEEDED FOR STARTUP

            If app.PlayoutSettings.MultiStationEnabled AndAlso app.PlayoutSettings.MultiStation.Stations.Count > 0 Then

                ' Get a list of the stations that are needed for multistation mode
                For Each station In app.PlayoutSettings.MultiStation.Stations

                    ' Protect from adding the same stationId twice
                    If stationQueue.Any(Function(q) q.Item1.StationId = station.StationId) Then Continue For

                    ' The try is per station, so a failed lookup or engine creation skips only
                    ' that station and the loop continues.
                    Try

                        Dim foundStation = myDB.Stations(station.StationId)
                        If foundStation IsNot Nothing Then

                            ' Split stations are limited by the split seat count and every other
                            ' type by the QAE seat count.
                            Dim maxStations As Integer = If(foundStation.StationType = StationInfo.StationTypeEnum.Split, Me.AllowedFeatures.MaximumNumberSplits, Me.AllowedFeatures.MaximumNumberQae)

                            Dim stationsOfThisTypeCount = stationQueue.Where(Function(q) q.Item1.StationType = foundStation.StationType).Count

                            ' With MaximumNumberSplits = 2 and three split stations configured,
                            ' the counts before each check are 0, 1 and 2, so the first two are
                            ' queued and the third is reported.
                            If stationsOfThisTypeCount < maxStations Then
                                ' A split station always gets a dedicated engine; this overwrites
                                ' the mode on the in-memory settings entry without saving it.
                                If foundStation.StationType = StationInfo.StationTypeEnum.Split Then
                                    ' Force the session/station to dedicated
                                    station.MediaEngineMode = MultiStation.MediaEngineModeEnum.Dedicated
                                End If

                                Dim engine As MediaEngine = My.MyWpfExtension.Application.MediaEngine
                                Select Case station.MediaEngineMode
                                    Case MultiStation.MediaEngineModeEnum.Shared
                                        ' -1 marks an unassigned engine, so the first shared
                                        ' station claims the shared engine's StationId and later
                                        ' shared stations leave it as it is.
                                        If My.MyWpfExtension.Application.MediaEngine.StationId = -1 Then
                                            My.MyWpfExtension.Application.MediaEngine.StationId = station.StationId
                                        End If
                                    Case MultiStation.MediaEngineModeEnum.Dedicated
                                        Dim filenameSuffix = My.MyWpfExtension.Application.GetPerStationFilenameSuffix(foundStation)
                                        Dim appType = MediaEngineSettings.LoadProfileAppTypeEnum.Playout
                                        ' A new engine is created per dedicated station, using a
                                        ' filename suffix derived from that station.
                                        engine = Await CreateDedicatedMediaEngineAsync(appType, filenameSuffix, foundStation)
                                        engine.StationId = station.StationId
                                End Select

                                stationQueue.Add(New Tuple(Of StationInfo, MediaEngine)(foundStation, engine))

                            Else
                                ' Stations over the limit are reported with their id, the limit
                                ' and the type, and are not queued.
                                ___BRDebug.ReportError(String.Format(PlayoutStringResources.OpeningStationId0BecauseYourLicenseAllowsMaximumStationsToBeOpenedText, station.StationId, maxStations, foundStation.StationType), "", silentMode)
                            End If
                        End If

                    Catch ex As Exception
                        'failed
                    End Try


                Next

            Else

                ' How about the user selecting a specific station on the command line
                Dim forceParam = GetStringSection2(Environment.CommandLine, "/StationId", "=", False, " ", True)

                ' The string comparison is True for any non-empty value; a value that cannot be
                ' converted to an integer throws inside the try and is ignored.
                If forceParam > "" Then
                    Try

                        Dim foundStation = myDB.Stations(CInt(forceParam))
                        If foundStation IsNot Nothing Then
                            stationQueue.Add(New Tuple(Of StationInfo, MediaEngine)(foundStation, Me.MediaEngine))
                        End If

                    Catch ex As Exception
                        'failed
                    End Try
                End If


                ' Reached only when neither the multi-station settings nor the command line
                ' supplied a station.
                If stationQueue.Count = 0 Then

                    ' Get it from the dialog - Default if no last station and Myriad was not run with StationId=## on the command line

                    If app.PlayoutSettings.Startup.AutoOpenStation = PlayoutSettingsCore.OpenOnStartupEnum.LastStationUsed Then

                        ' Get the Last used StationId and open it
                        Dim station As StationInfo = Nothing
                        ' The last used id is read from the saved startup settings.
                        Dim lastStationId As Integer = app.PlayoutSettings.Startup.InitialStationId

                        ' When cloud storage is connected, cloud station verification runs for the
                        ' last id before the local lookup.
                        If AzureMethods.AzureStorage.IsConnected Then
                            ' We need no restrictions!
                            Await myDB.VerifyAllCloudStationsExistAsync(lastStationId, True)
                        End If


                        ' TryGetValue leaves station as Nothing for an unknown id, so nothing is
                        ' queued instead of an exception being thrown.
                        myDB.Stations.TryGetValue(lastStationId, station)
                        If station IsNot Nothing Then
                            stationQueue.Add(New Tuple(Of StationInfo, MediaEngine)(station, Me.MediaEngine))
                        End If

                    Else
                        ' Any other AutoOpenStation setting ends startup here without opening a
                        ' station.
                        Console.WriteLine("No station pre-selected in settings, no /StationId on command line. Cannot continue")
                        app.IsSelectingStationProcessActive = False
                        ___BRDebug.ExitMethod2(DebugMode.Playout, "No stations selected to open")
                        Return False
                    End If

                End If

            End If

        End If


        ' If no stations added by now, try the last used station
        If stationQueue.Count = 0 Then
            Try
                Dim lastStationId As Integer = -1
                If lastStationId < 0 Then
                    My.MyWpfExtension.Application.IsSelectingStationProcessActive = False
                    Return False
                End If

                Dim st = Await myDB.ReadStationInfoAsync(lastStationId, silentMode)
                If st Is Nothing Then
                    My.MyWpfExtension.Application.IsSelectingStationProcessActive = False
                    ___BRDebug.ExitMethod2(DebugMode.Playout, $"Failed to read StationId {lastStationId}")
                    Return False
                Else
                    stationQueue.Add(New Tuple(Of StationInfo, MediaEngine)(st, Me.MediaEngine))
                End If

            Catch ex As Exception
                app.IsSelectingStationProcessActive = False
                ___BRDebug.ExitMethod2(DebugMode.Playout, "Failed")
                Return False
            End Try
        End If


        ' OPEN STATIONS

        If stationQueue.Count > 0 Then

            Dim result As Boolean = False
            Dim showMultiStation As Boolean = False

            ' Entries are sorted by the numeric order of StationType and then by ascending
            ' StationId, so stations of one type open together.
            Dim orderedStationQueue = stationQueue.OrderBy(Function(s) s.Item1.StationType).ThenBy(Function(s) s.Item1.StationId).ToList


            For Each stationEngineCombo In orderedStationQueue

                ' A station that fails to open does not stop the loop; result becomes True as soon
                ' as any one opens.
                If Await My.MyWpfExtension.Application.OpenStationAsync(stationEngineCombo.Item1, stationEngineCombo.Item2, Me.CmdLineSilent) Then
                    result = True
                    If stationEngineCombo.Item1.StationType = StationInfo.StationTypeEnum.Split Then showMultiStation = True
                End If
            Next

            If showMultiStation Then
                ' Every split manager is asked to report, not only those belonging to stations
                ' opened here.
                For Each splitManager In GaldeLio.MyriadPlayoutCore6.Splits.SplitManagers.GetAllSplitManagers
                    splitManager.ReportAvailableSplitGroupsAsync(True)
                Next
            End If

            app.IsSelectingStationProcessActive = False
            ___BRDebug.ExitMethod2(DebugMode.Playout, "result:" & result.ToString)
            Return result
        End If


        app.IsSelectingStationProcessActive = False
        ___BRDebug.ExitMethod2(DebugMode.Playout, "result: failed")
        Return False

    End Function

#End Region

End Class
#End If
