Imports System.Threading
Imports GaldeLio.MyriadNewsDatabaseCore6.My.Resources
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace Sources
Partial Public Class NewsSource

    Public Async Function ShutdownSourceAsync() As Task
        ' Repeat calls return here, so shutting down an already stopped or inactive source does
        ' nothing.
        If Status = StatusEnum.Inactive OrElse Status = StatusEnum.Stopped Then Exit Function
        DebugMode.EnterMethod()

        ' Stopping rather than Active keeps the timer handler and check-now from restarting the
        ' timer while shutdown runs.
        Status = StatusEnum.Stopping
        AddToLog(String.Format(GeneralResources.ShuttingDownValueText, Name))

        'Stop the timer and cancel any check in progress
        _PeriodicTimer?.Stop()
        ' Cancel before awaiting the shutdown so a running check is asked to stop.
        CheckForNewStoriesCts?.Cancel()

        'Shutdown the underlying components in parallel
        Await Task.Run(AddressOf Shutdown)

        'Reset the progress counter
        Progress.CurrentActionProgress = 0
        Progress.MultiLineCaption = Nothing

        'Shutdown the configurations
        If Configuration?.TextConfiguration IsNot Nothing Then Await Configuration.TextConfiguration.CloseAsync()
        If Configuration?.AudioConfiguration IsNot Nothing Then Await Configuration.AudioConfiguration.CloseAsync()

        'Clean up the FTP client
        If _FtpClient IsNot Nothing Then
            Await _FtpClient.Disconnect
            _FtpClient = Nothing
        End If

        Status = StatusEnum.Stopped
        AddToLog(String.Format(GeneralResources.ShutdownValueText, Name))
        DebugMode.ExitMethod()
    End Function
#Region "Periodic check functions"
    Private Async Sub _PeriodicTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _PeriodicTimer.Elapsed
        If Configuration Is Nothing Then Return
        If CheckingInProgress Then Return
        If Not IsEnabled Then
            If Status = StatusEnum.Active Then _PeriodicTimer?.Start()
            Return
        End If

        'If there is no stored previous date, this has never been run so set it to now
        If LastCheckedDateUtc = Date.MinValue Then LastCheckedDateUtc = Date.UtcNow

        'Has the check interval passed since this was last run?
        Dim Difference As TimeSpan = Date.UtcNow - LastCheckedDateUtc
        ' For example, a 15-minute interval checked 4 minutes ago gives 11 minutes remaining.
        TimeToNextCheck = TrimmedTime(RoundUpToSecond(Configuration.CheckInterval - Difference), TrimTimeParts.LMinsSecs)

        If Difference < Configuration.CheckInterval Then
            If Status = StatusEnum.Active Then _PeriodicTimer?.Start()
            Return
        End If

        ' CheckForNew logs a failure and resets the progress even when the check throws.
        Await CheckForNew()

        ' If the source was shut down during the check, the timer stays stopped.
        If Status = StatusEnum.Active Then _PeriodicTimer?.Start()  ' Start again
    End Sub

    ''' <summary>Perform the check now action</summary>
    Private Async Sub ExecuteCheckNowAsync()
        'Stop the periodic timer
        _PeriodicTimer?.Stop()

        'Invoke the check asynchronously; CheckForNew logs a failure and resets the progress
        Await Task.Run(AddressOf CheckForNew)

        If Status = StatusEnum.Active Then _PeriodicTimer?.Start()  ' Start again
    End Sub


#End Region

End Class
End Namespace
