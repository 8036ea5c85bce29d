' Registers remote media engines as locations in the Myriad database when their configuration
' changes, and opens stations at application startup. The startup routine opens stations, then
' picks the stations whose logs should start automatically, either because the last session was
' running and auto-restart is enabled, or because a /LogStart command-line switch is present.
' Auto-start waits a delay, requires the media database to hold items, and waits for each chosen
' station's controls to load. Otherwise it records a user-cancelled event and clears the saved
' running and on-air flags.
Option Strict Off

Imports System.ComponentModel
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6


Partial Public Class Application : Inherits System.Windows.Application
  Implements IAppCallback, INotifyPropertyChanged


'-----------------------------------------------------------------------------


  Private Async Sub HandleMediaConfigurationChangedEventAsync( _
  ByVal sender As MediaEngineRemote, _
  ByVal e As EventArgs)

    '****
    Await Me.ProcessMediaConfigurationChangedAsync(sender, e)

  End Sub


'-----------------------------------------------------------------------------


  Private Async Function ProcessMediaConfigurationChangedAsync( _
  ByVal sender As MediaEngineRemote, _
  ByVal e As EventArgs) As Task

    '****
    If sender?.InstanceVersion Is Nothing = False Then
      ' Hardcore is the default, so a missing application information result or an unlisted engine
      ' type still registers as Hardcore; only WindowsClassic changes it.
      Dim SoftwareType As LocationInfo.SoftwareTypeEnum = LocationInfo.SoftwareTypeEnum.MyriadMediaEngine6Hardcore

      If sender.RemoteApplicationInformation Is Nothing = False Then
        Select Case sender.RemoteApplicationInformation.EngineType
          Case GetApplicationInformationResult.Types.EngineTypeEnum.WindowsHardcore
            SoftwareType = LocationInfo.SoftwareTypeEnum.MyriadMediaEngine6Hardcore

          Case GetApplicationInformationResult.Types.EngineTypeEnum.WindowsClassic
            SoftwareType = LocationInfo.SoftwareTypeEnum.MyriadMediaEngine6Classic

          Case Else

        End Select
      End If

      ' The version text combines both version fields, so information version "X" and assembly
      ' version "Y" give "X (Y)". The display name comes from the enum's description, and the IP
      ' override list is set empty.
      Dim Params As New RegisterLocationParams(sender.RemoteMachineName,
                                               SoftwareType,
                                               $"{sender.InstanceVersion?.InformationVersion} ({sender.InstanceVersion?.AssemblyVersion})",
                                               EnumFunctions.EnumDescription(SoftwareType),
                                               Nothing) With {.OverrideIPAddresses = New List(Of String)}

      Dim Result = Await _MyriadDatabase.RegisterLocationAsync(Params)

      ' A non-null result with a non-zero Result value counts as registered.
      Dim Registered As Boolean = Result Is Nothing = False AndAlso Result.Result <> 0

    End If


  End Function


'-----------------------------------------------------------------------------


  Private Async Function OpenStartupStationsAsync( _
  ByVal ct As Threading.CancellationToken) As Task(Of Boolean)

    ' Try to open all stations. If some fail, login, and then we 
    ' try to open again. 
    ' Repeat until all stations have been opened. (Or failed to open)

    '****
    Dim ResumeAfterCrash As Boolean
    Dim HadOnAirControl As Boolean

    Dim Success As Boolean
    Dim Response As IntegerResult

    ___BRDebug.EnterMethod2(DebugMode, "")


    '****
    ResumeAfterCrash = PlayoutSettingsCore.GetLastQaeWasRunning(LocationInfo.SoftwareTypeEnum.VercastPlayout6)
    HadOnAirControl = PlayoutSettingsCore.GetLastHadOnAirControl(LocationInfo.SoftwareTypeEnum.VercastPlayout6)


    '****
    If ResumeAfterCrash = True AndAlso DirectCast(Me.PlayoutSettings, PlayoutSettingsCore).MultiStationEnabled = False Then
      Success = Await Me.PromptOpenStationAsync(Application.LoginReasonEnum.Startup, DirectCast(Me.PlayoutSettings, PlayoutSettingsCore).LastStationId, Me.CmdLineSilent)
    End If


    If Success = False Then
      Success = Await Me.PromptOpenStationAsync(Application.LoginReasonEnum.Startup, Me.CmdLineSilent)
    End If


    Dim ResumeAfterCrashLogs As New List(Of Tuple(Of ActiveStationInfo, TimeSpan))

    If Success = True Then

      For Each ActiveStation As ActiveStationInfo In Me.ActiveStations.Values
        If ActiveStation?.MyriadLog Is Nothing = False Then
          Dim QaeSettings As StationSettings.QaeSettings = ActiveStation.MyriadLog.StationSettings.Qae
          Dim LogToPlay As String

          ' And binds tighter than Or, so this reads as (ResumeAfterCrash And
          ' AutoRestartIsEnabled) Or a /LogStart switch. Crash resume takes priority when choosing
          ' the delay.
          If ResumeAfterCrash And QaeSettings.AutoRestartIsEnabled Or Environment.CommandLine.IndexOf("/LogStart", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            Dim ResumeAfterCrashDelay As TimeSpan = TimeSpan.Zero

            If ResumeAfterCrash And QaeSettings.AutoRestartIsEnabled Then
              ResumeAfterCrashDelay = QaeSettings.AutoRestartDelayDuration

            Else
              ' Takes the text after "/LogStart=" up to the next space, so "/LogStart=30" gives a
              ' 30-second delay. A missing, zero or non-numeric value gives Val 0 and leaves the
              ' delay at zero.
              LogToPlay = ModGeneral.GetStringSection2(Environment.CommandLine, "/LogStart", "=", False, " ", True)

              If Not String.IsNullOrEmpty(LogToPlay) AndAlso Val(LogToPlay) > 0 Then
                ResumeAfterCrashDelay = TimeSpan.FromSeconds(Val(LogToPlay))
              End If

            End If

            ResumeAfterCrashLogs.Add(New Tuple(Of ActiveStationInfo, TimeSpan)(ActiveStation, ResumeAfterCrashDelay))

          End If

        End If

      Next

    End If


    '****
    If ResumeAfterCrashLogs.Count > 0 Then
      ___BRDebug.Append("Auto-starting log playback(s)", DebugMode, DebugIndent.None)

      Dim ResumeAfterCrashNow As Boolean = False

      ' Auto-start goes ahead only if the media database reports at least one item. A null
      ' response makes the comparison Nothing, which If treats as False.
      Response = Await _MyriadDatabase.[Media].ReadNumberOfMediaItemsAsync()

      If Response?.Result > 0 Then
        ResumeAfterCrashNow = True

        Console.WriteLine(String.Format("Auto-restarting Station in {0} seconds..", ResumeAfterCrashLogs.FirstOrDefault.Item2.TotalSeconds))

        Try
          ' Only the first collected station's delay is awaited, and it applies to every station
          ' in the list.
          Await Task.Delay(ResumeAfterCrashLogs.FirstOrDefault.Item2, ct)

        Catch ex As TaskCanceledException
          ___BRDebug.ExitMethod2(DebugMode, "AutoRestart cancelled")

          Return False

        Catch ex As Exception
          ___BRDebug.ReportError("AutoRestarting the stations", ex, Me.CmdLineSilent, False)
          ___BRDebug.ExitMethod2(DebugMode, "")

          Return False

        End Try


        Console.WriteLine("Auto-restarting")
      End If


      '****
      If ct.IsCancellationRequested Then
        ___BRDebug.ExitMethod2(DebugMode, "AutoRestart cancelled")

        Return False
      End If


      '****
      If ResumeAfterCrashNow Then

        Dim Tasks As New List(Of Task)

        For Each Item In ResumeAfterCrashLogs
          If Item.Item1 Is Nothing = False Then
            ' Each station's control-loading wait runs on the thread pool at the same time, and
            ' the empty Catch below keeps one failure from stopping startup.
            Tasks.Add(Task.Run(AddressOf Item.Item1.WaitForControlsLoaded))
          End If
        Next

        Try
          Await Task.WhenAll(Tasks)

        Catch ex As Exception

        End Try


      Else
        ___BRDebug.Append("Auto-starting log playback cancelled", DebugMode, DebugIndent.None)

        ' Need to remove the lockout here, if we are not auto resuming.
        Await Me.DirectoryDatabase.AddEventAsync(New EventItem(2004, 2, My.Resources.GeneralResources.UserCancelledText, DirectoryEventStatusEnum.None))

        ' Clearing both flags keeps the next startup from treating this session as one to resume.
        PlayoutSettingsCore.SetLastQaeWasRunning(LocationInfo.SoftwareTypeEnum.VercastPlayout6, False)
        PlayoutSettingsCore.SetLastHadOnAirControl(LocationInfo.SoftwareTypeEnum.VercastPlayout6, False)


      End If

    End If

    ___BRDebug.ExitMethod2(DebugMode, "Result:" & Success)

    ' Reports whether a station was opened, whether or not any log playback was auto-started.
    Return Success

  End Function


End Class
