' Brings the remote editing server up, step by step, and returns an exit code to the caller. It
' prepares the staging and transport folders, opens the Myriad database, registers this machine as
' a location, and syncs station names, API keys and enabled features from the cloud and from
' station enabler codes. It then copies the news CMS publishing app, connects to the Azure service
' bus, and checks voice link settings against the audio format. Only after that does it start the
' web services host and the timers. The order matters: the timers and the listener start last, so
' they only run once the database and the EnabledFeatures value are set.
Imports System.Data.SqlClient
Imports System.IO
Imports GaldeLio.Common6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.Multimedia6

Partial Public Class RemoteEditEngine
    ''' <summary>
    ''' Returns Success on every path except a failed database open, which ends startup early with
    ''' DatabaseUpgradeNeeded. Other failures (folders, location registration, CMS copy, web host)
    ''' are logged or shown, and startup carries on.
    ''' </summary>
    Public Async Function StartAsync() As Task(Of ExitCodesEnum)

        EnterMethod2(DebugMode.Normal, "")

        Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Services, RemoteResources.StartingRemoteEngineEllipsisText)

        Await Task.Yield() 'This forces the function back to the calling code and prevent blocking

        Dim ServerSettings As RESSettings = My.Application.RemoteEditServerSettings

        'Check if the directories exist a create if required
        If CreateDirectory(ServerSettings.StagingDirectory, True) = False Then
            ' Failing to create the staging folder is only logged; the listing below then finds no
            ' valid directory and the cleanup is skipped.
            SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Error, "", String.Format(RemoteResources.FailedToCreateStagingFolderValueEllipsisText, ServerSettings.StagingDirectory))
        End If

        Dim SubDirs() As String = Nothing

        ' Only top-level subfolders are listed; any leftover subfolder is taken as a sign that
        ' earlier sessions need cleaning up.
        If CheckDirectoryIsValid(RESSettings.StagingDirectory, True) = CheckDirectoryResultsEnum.Success Then SubDirs = My.Computer.FileSystem.GetDirectories(RESSettings.StagingDirectory, FileIO.SearchOption.SearchTopLevelOnly, "*").ToArray

        If SubDirs IsNot Nothing AndAlso SubDirs.Any Then
            'Clean up previous sessions
            SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Error, "", String.Format(RemoteResources.CleaningUpPreviousSessionsInValueEllipsisText, ServerSettings.StagingDirectory))
            ' The whole staging directory and its content are deleted on a thread-pool thread
            ' rather than on the startup path itself.
            Dim t As Task = Task.Run(Sub() 'run in a different thread
                                         SharedMethods.DeleteDirectoryAndContent(ServerSettings.StagingDirectory, 100)
                                     End Sub)
            ' WaitAll blocks until both tasks finish, so startup pauses until the deletion is done
            ' and for at least 1200 ms, whichever is longer.
            Task.WaitAll(t, Task.Delay(1200))
        End If

        ' As with staging, a failure here is logged and startup goes on.
        If CreateDirectory(ServerSettings.TransportFilesDirectory, True) = False Then
            SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Error, "", String.Format(RemoteResources.FailedToCreateTransportFilesStagingFolderValueEllipsisText, ServerSettings.TransportFilesDirectory))
        End If

        SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Error, "", String.Format(RemoteResources.OpeningConnectionToDatabaseValueEllipsisText, ServerSettings.SingleDatabaseName))

        'Open the database
        InternalMyriadDatabase = New MyriadDatabase(Nothing, My.Application.SharedSettings.FileLocations, My.Application.DirectoryDatabase)

        Dim Database As MyriadDatabase = InternalMyriadDatabase
        ' If the open fails, nothing below runs: no location is registered, no timers start, and
        ' the caller gets DatabaseUpgradeNeeded.
        If Await Database.OpenDatabaseAsync(ServerSettings.SingleDatabaseName, My.Application.SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, New OpenDatabaseParams(True, My.Application.CmdLineSilent)) = False Then
            SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Error, "", String.Format(RemoteResources.FailedToOpenMyriadDatabaseValueEllipsisText, ServerSettings.SingleDatabaseName))
            ExitMethod("Failed to Open the Myriad Database")
            Return ExitCodesEnum.DatabaseUpgradeNeeded
        End If

        'Here work out if we should turn on replication tracking and force enabled stations to retrieve the details
        If Database.DatabaseSettings.Remote.StoreReplicationInformation AndAlso My.Application.DirectoryDatabase.DirectorySettings.StoreReplicationInformation = False Then
            My.Application.DirectoryDatabase.DirectorySettings.StoreReplicationInformation = True
            My.Application.DirectoryDatabase.WriteSettings(My.Application.DirectoryDatabase.DirectorySettings)
        End If

        'Register the MyriadEdit application as a location
        Dim MachineName As String = "" : Dim DefaultName As String = ""
        MachineName = AzureMethods.AzureStorage.GetEffectiveMachineName()
        DefaultName = AzureMethods.AzureStorage.GetDefaultLocationName("Remote")

        ' The location is registered under the effective machine name, the MyriadRes software
        ' type, the informational version and the profile name. A Result of 0 is treated as
        ' failure.
        Dim RegLocResults As IntegerResult = Await Database.RegisterLocationAsync(New RegisterLocationParams(MachineName, LocationInfo.SoftwareTypeEnum.MyriadRes, GetApplicationInformationalVersion(True), DefaultName, Database.FileLocations.ProfileName))
        If RegLocResults.Result = 0 Then SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Error, "", String.Format(DatabaseResources.FailedToRegisterLocationInMyriadDatabaseValueText, ServerSettings.SingleDatabaseName, RegLocResults.FailOrExceptionMessage))

        'Update any report templates form the installation values
        DbCoreShared.CopyReportTemplates(My.Application.Info, My.Application.SharedSettings.FileLocations, False, True)

        ' Set even when registration failed, so LocationId can be 0 after a logged failure.
        InternalMyriadDatabase.LocationId = RegLocResults.Result

        If AzureStorage.IsConnected Then
            'Give the application some identity in database.
            If AzureStorage.StationName > "" AndAlso (AzureStorage.StationId = 0) AndAlso AzureStorage.CurrentSettings.DatabasesLocationBypassed = False AndAlso
                AzureStorage.StationName.Equals(Database.DatabaseDescription?.Description, StringComparison.InvariantCulture) = False Then
                Database.DatabaseDescription.Description = AzureStorage.StationName
                ' A dedicated connection writes the description to the database and is disposed by
                ' the Using block once the write completes.
                Using conn As SqlConnection = Await Database.GetNewDbConnectionAsync(False)
                    Await DatabaseMethods.SetDatabaseDescriptionAsync(conn, DatabaseDescription.DatabaseTypeEnum.MyriadRemote, 0, Database.DatabaseDescription.Description)
                End Using
            End If

            If AzureStorage.CurrentSettings.BRApiKey > "" Then
                'See if the database key needs to be updated
                Dim station As StationInfo = Database.GetStationInfo(AzureStorage.StationId)
                ' Keys are compared case-insensitively, so a key that differs only in letter case
                ' is not rewritten.
                If station IsNot Nothing AndAlso Not String.Equals(AzureStorage.CurrentSettings.BRApiKey, station.BRApiKey, StringComparison.InvariantCultureIgnoreCase) Then
                    station.BRApiKey = AzureStorage.CurrentSettings.BRApiKey
                    Database.WriteStationInfo(station)
                End If
            End If


            'Do an initial update off the internal structures
            SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Error, "", String.Format(RemoteResources.VerifyingAllCloudStationsExistInDatabaseValueText, ServerSettings.SingleDatabaseName))
            ' Runs before the station loop below, so any cloud stations it adds can be included
            ' when enabler codes are read.
            Await Database.VerifyAllCloudStationsExistAsync(Nothing, True)
            SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Error, "", RemoteResources.VerifyingAllCloudStationsCompletedText)
        End If

        ' One features object is shared by all stations. It starts with LogEditing and
        ' AiVoiceLinks on, and each enabled top-level station's enabler adjusts it in turn. The
        ' combined result is published at the end of the loop.
        Dim EnabledFeaturesInfo As New IConnectionSr.EnabledRESFeaturesInfo With {.LogEditing = True, .AiVoiceLinks = True}

        ' The loop runs over a list copy of the Stations values, so the collection itself is not
        ' enumerated while stations are written back.
        Dim Stations As List(Of StationInfo) = InternalMyriadDatabase.Stations.Values.ToList
        For Each station As StationInfo In Stations
            ' Child stations and disabled stations are skipped; they contribute nothing to the
            ' enabled features.
            If station.HasParentStation = False AndAlso station.IsEnabled Then
                'Get the details back from the server
                Dim StationEnabler As StationEnablerCodeInfo = Await InternalMyriadDatabase.ReadStationEnablerCodeAsync(station.StationId, False, False, True)
                If StationEnabler IsNot Nothing Then
                    UpdateEnabledFeaturesWithEnabler(StationEnabler, EnabledFeaturesInfo)
                    Dim ChangesMade As Boolean = False
                    ' A station takes the enabler's name only when that name is non-empty and
                    ' differs case-sensitively, e.g. "radio one" replaces "Radio One".
                    If StationEnabler.StationName > "" AndAlso StationEnabler.StationName.Equals(station.StationName, StringComparison.InvariantCulture) = False Then
                        station.StationName = StationEnabler.StationName
                        ChangesMade = True
                    End If
                    ' The cloud API key is copied only for a station with StationId 0 while Azure
                    ' is connected. Unlike the check above, this comparison is case-sensitive.
                    If station.StationId = 0 Then
                        If AzureStorage.IsConnected Then
                            With station
                                If AzureStorage.CurrentSettings?.BRApiKey > "" AndAlso AzureStorage.CurrentSettings.BRApiKey.Equals(.BRApiKey, StringComparison.InvariantCulture) = False Then
                                    .BRApiKey = AzureStorage.CurrentSettings.BRApiKey
                                    ChangesMade = True
                                End If
                            End With
                        End If
                    End If
                    ' Each station is written at most once, and only when its name or key actually
                    ' changed.
                    If ChangesMade Then InternalMyriadDatabase.WriteStationInfo(station)

                End If
            End If
        Next


        ' Published only after every station's enabler has been applied, so readers of
        ' EnabledFeatures see the combined result.
        EnabledFeatures = EnabledFeaturesInfo

        ' The database's own housekeeping timer starts here; the engine's housekeeping timer
        ' starts separately at the end.
        InternalMyriadDatabase.StartHousekeepingTimer(True)

        'We no longer need access to the internal database - it is a singleton so any other routine getting access will use this one
        Database = Nothing

        With ServerSettings
            SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Error, "", String.Format(RemoteResources.OpenedConnectionToDatabaseValueText, ServerSettings.SingleDatabaseName))

            ' The CMS app copy is attempted only when a news database is configured.
            If .NewsDatabaseName > "" Then
                'Copy the latest version of the CMS publishing app into the Remote Location if it exists
                Try
                    Dim AppFolder As String = Path.Combine(My.Application.SharedSettings.FileLocations.News, "CmsApp")
                    ' If the CmsApp folder is missing, EnumerateFiles throws, and the outer Try
                    ' swallows it; startup then continues without a warning.
                    Dim CmsApp As List(Of String) = Directory.EnumerateFiles(AppFolder, "*.exe").ToList
                    If CmsApp IsNot Nothing Then
                        ' Only top-level .exe files decide whether the app is present; the copy
                        ' below then takes every file in every subfolder.
                        If CmsApp.Count = 0 Then
                            SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Error, "", String.Format(RemoteResources.WarningNoNewsCmsPublishingAppWasFoundInValueText, AppFolder))
                        Else

                            'Copy the latest installation executable file into the MyriadNewsWorking Remote directory
                            Dim LocalNewsCmsAppFolder As String = NewsDbCoreShared.GetLocalNewsCMSAppPath(RESSettings.ProfileName)
                            Try
                                ' If the local target folder can't be created, no files are copied
                                ' and no message is logged.
                                If CreateDirectory(LocalNewsCmsAppFolder, False) Then
                                    Dim SourceExeList As List(Of String) = Directory.EnumerateFiles(AppFolder, "*.*", SearchOption.AllDirectories).ToList
                                    For Each fn As String In SourceExeList
                                        ' Strips the source folder and its separator to get a
                                        ' relative path. For example, AppFolder "N\CmsApp" and
                                        ' file "N\CmsApp\sub\a.dll" give "sub\a.dll", which is
                                        ' then rooted in the local folder.
                                        Dim DestinationFile As String = fn.Substring(Len(AppFolder) + 1)
                                        DestinationFile = Path.Combine(LocalNewsCmsAppFolder, DestinationFile)
                                        Try
                                            ' Creates any subfolder the relative path needs; the
                                            ' copy then overwrites an existing file.
                                            Directory.CreateDirectory(Path.GetDirectoryName(DestinationFile))
                                            File.Copy(fn, DestinationFile, True)
                                        Catch ex As Exception
                                            ' A failed file is reported and the loop moves on, so
                                            ' one bad file does not stop the rest from copying.
                                            ReportError(String.Format(GeneralResources.CopyingLatestVersionOfNewsCMSPublishingAppErrorText, fn, DestinationFile), ex, True)
                                        End Try
                                    Next
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                    End If

                Catch ex As Exception
                End Try

            End If
        End With

        If AzureStorage.IsConnected Then
            Dim AzureSettings As AzureStorage.AzureSettings = AzureStorage.CurrentSettings

            'Here connect to the service bus
            If AzureSettings.ServiceBusEndPoint > "" Then

                SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Services, "Connecting to event notification provider")

                ' The topic name is built from the shared settings location id, not the id just
                ' registered. For example, location 12 gives "RES12".
                Dim TopicName As String = "RES" & ModGeneral.ToInvariantString(My.Application.SharedSettings.LocationId)

                AzureMessagingProvider = New AzureMethods.AzureMessagingProvider(AzureSettings.ServiceBusEndPoint, TopicName)

                Dim CreationResults As BooleanResult = AzureMessagingProvider.CreateServiceClient()

                ' Topics and the queue are set up only when the service client was created
                ' successfully; otherwise the engine runs without service bus messaging.
                If CreationResults IsNot Nothing AndAlso CreationResults.Result Then

                    Dim TopicsToCreate As New List(Of TopicStructure)
                    Dim TopicsToCreateWithSubscription As New List(Of TopicStructure)
                    ' The same All topic goes into both lists, so it is created and also
                    ' subscribed to.
                    Dim CriticalSubscriptionTopic As New TopicStructure With {.Topic = TopicStructure.TopicEnum.All}
                    TopicsToCreate.Add(CriticalSubscriptionTopic)
                    TopicsToCreateWithSubscription.Add(CriticalSubscriptionTopic)
                    Dim TopicsResults As BooleanResult = Await AzureMessagingProvider.AddTopicAsync(TopicsToCreate, TopicsToCreateWithSubscription)

                    ' Add a queue of our own that is one way to the server
                    Dim BackendWorkData As New QueueStructure() With {.Queue = QueueStructure.QueueEnum.BackEndMessages}
                    ' Adds the one-way back-end messages queue, with Nothing as the second
                    ' argument.
                    Dim QueueResults As BooleanResult = Await AzureMessagingProvider.AddQueueAsync({BackendWorkData}.ToList, Nothing)

                End If
            End If
        End If

        If ServerSettings.VoiceLinkProcessingIsEnabled = True Then
            ' When the primary audio format is Opus, voice link processing is switched off in the
            ' settings for the rest of the run, and a critical message is logged.
            If InternalMyriadDatabase.DatabaseSettings.Media.PrimaryAudioFormat.FormatType = AudioFormat.FormatTypeEnum.Opus Then
                SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Error, "", RemoteResources.CriticalCommandLineProcessorsCannotProcessOpusAudioFilesSoVTProcessingDisabledText)
                ServerSettings.VoiceLinkProcessingIsEnabled = False
            End If
        End If

        ' Without an Azure connection, TTS requests come through the SQL notifier instead of the
        ' service bus.
        If AzureStorage.IsConnected = False Then
            'Start the SQL queue and publishing
            SetupUserTokenSqlNotifier() 'This connects us to the database to get TTS requests.
        End If

        'Start the public connection listener and let the application start for real now.
        Dim FirstStart As Boolean = StartWebServicesHost()
        Dim StartMessage As String = ""
        Dim DisplayMessage As Boolean
        ' A failed web services host start is shown on the console, but startup still continues
        ' and ends with Success.
        If FirstStart = False Then
            StartMessage = RemoteResources.ProblemStartingRemoteEditingMyriadAnywhereDataServiceText
            DisplayMessage = True
        End If

        If DisplayMessage Then Console.WriteLine(StartMessage)

        Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Services, RemoteResources.StartedRemoteEngineText)

        'Start the connection and lock check minute timer only when processing has actually started
        _ConnectionExpiryTimer.Start()

        ' The processing timer starts only after the listener, so queued work is not picked up
        ' before the engine is fully running.
        _ProcessingTimer.Start()

        ' The engine's housekeeping timer starts last, after the database's own housekeeping timer
        ' started earlier.
        _HouseKeepingTimer.Start()

        ExitMethod2(DebugMode.Normal, "")

        ' Reached even if the web host or the service bus failed to start; only the database open
        ' can change the result.
        Return ExitCodesEnum.Success

    End Function

End Class
