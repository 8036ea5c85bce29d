' Stops, starts and restarts a Windows service by name through ServiceController. Each routine
' opens its own controller and first checks the current status, so it can skip work when the
' service is already in the wanted state. RestartServiceAsync stops the service itself, then hands
' StartServiceAsync whatever is left of the same timeout budget. When silentMode is set, the
' message boxes shown here are skipped; the flag is also passed on to ReportError with any
' exception.
Imports System.ServiceProcess
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6

Public Module ServiceMethods

    Public Const MYRIAD_MANAGEMENT_SERVICE_NAME As String = "MyriadManagementService6"
    Public Const MYRIAD_MANAGEMENT_SERVICE_HUMANNAME As String = "GaldeLio Myriad Management Service v6"

    Public Const WINDOWS_AUDIO_SERVICENAME As String = "Audiosrv"

    ''' <summary>
    ''' Blocks the calling thread in WaitForStatus for up to timeoutMilliseconds. If that time runs
    ''' out, ServiceController throws a TimeoutException, which the second Catch reports like any
    ''' other failure.
    ''' </summary>
    Public Sub StopService(serviceName As String, timeoutMilliseconds As Integer, silentMode As Boolean)
        Using svc As New ServiceController(serviceName)
            Try
                ' A stop already under way counts as stopped, so the call returns at once instead
                ' of waiting for it to finish.
                If svc.Status = ServiceControllerStatus.Stopped OrElse svc.Status = ServiceControllerStatus.StopPending Then
                    If Not silentMode Then
                        MessageBox.Show(My.Resources.GeneralResources.ServiceAlreadyStoppedText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                    End If
                    Exit Sub
                End If
            Catch ex As Exception
                ' An error while reading the status, such as an unknown service name, is reported
                ' and ends the call.
                ReportError(My.Resources.ServiceDaemonResources.StoppingMyriadManagementServiceText, ex, silentMode)
                Exit Sub
            End Try
            Try
                Dim ts As TimeSpan = TimeSpan.FromMilliseconds(timeoutMilliseconds)

                svc.Stop()
                svc.WaitForStatus(ServiceControllerStatus.Stopped, ts)

                If Not silentMode Then
                    MessageBox.Show(My.Resources.GeneralResources.ServiceHasStoppedText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                End If
            Catch ex As Exception
                ReportError(My.Resources.ServiceDaemonResources.StoppingMyriadManagementServiceText, ex, silentMode)
            End Try
        End Using

    End Sub

    ''' <summary>
    ''' Returns True if the service is running, either already or within the timeout. It returns
    ''' False once the service is seen stopped or stop pending, on an exception, after a zero or
    ''' negative timeout, and when the polling deadline passes, since the function then ends without
    ''' a Return.
    ''' </summary>
    Public Async Function StartServiceAsync(serviceName As String, timeoutMilliseconds As Integer, silentMode As Boolean, profileName As String) As Task(Of Boolean)

        Using svc As New ServiceController(serviceName)

            Try

                'If the service is already running, don't try and start it
                If svc.Status = ServiceControllerStatus.Running Then
                    If Not silentMode Then
                        MessageBox.Show(My.Resources.GeneralResources.ServiceAlreadyRunningText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                    End If
                    Return True
                End If

                ' The profile name becomes the only start argument, built by AddStringSection2.
                Dim cmdLineArgs As New List(Of String) From {
                    AddStringSection2("", "/Profile", profileName, "=", False, " ")
                }

                svc.Start(cmdLineArgs.ToArray())

                ' Exit Function here yields the default Boolean, False, without the status being
                ' checked.
                If timeoutMilliseconds <= 0 Then Exit Function 'If timeout isn't set, exit now (speeds up startup)!

                ' A poll made before the service leaves Stopped would be reported as a failed
                ' start, so the first check waits briefly.
                Await Task.Delay(500)

                ' The deadline starts after the initial pause. With a timeout of 3000 ms, polling
                ' runs until about 3500 ms after Start, plus one final 250 ms delay.
                Dim endTime = DateTime.UtcNow.AddMilliseconds(timeoutMilliseconds)
                Do While (DateTime.UtcNow <= endTime)
                    ' Status is cached by the controller; without Refresh the loop would keep
                    ' seeing the same value.
                    svc.Refresh()
                    Select Case svc.Status
                        Case ServiceControllerStatus.Running
                            If Not silentMode Then
                                MessageBox.Show(My.Resources.GeneralResources.ServiceHasStartedText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                            End If
                            Return True
                        Case ServiceControllerStatus.Stopped, ServiceControllerStatus.StopPending
                            If Not silentMode Then
                                MessageBox.Show(My.Resources.GeneralResources.ServiceHasStoppedOrFailedToStartText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                            End If
                            Return False 'Here, we just exit as we already know the service has stopped or is stop pending (no need to wait for timeout)
                        Case Else
                            ' StartPending and any other transitional state keep the loop polling.
                            Await Task.Delay(250)
                    End Select
                Loop

            Catch ex As Exception
                ReportError(My.Resources.ServiceDaemonResources.StartingMyriadManagementServiceText, ex, silentMode)
                Return False
            End Try
        End Using

    End Function

    Public Async Function RestartServiceAsync(serviceName As String, timeoutMilliseconds As Integer, silentMode As Boolean,
                profileName As String) As Task

        Using svc As New ServiceController(serviceName)

            Try

                ' Records a starting tick so the time spent stopping can be subtracted from the
                ' budget passed to the start.
                Dim tc As Integer = Environment.TickCount
                Dim ts As TimeSpan = TimeSpan.FromMilliseconds(timeoutMilliseconds)

                If (svc.Status <> ServiceControllerStatus.Stopped) Then
                    svc.Stop()
                End If

                If svc.Status <> ServiceControllerStatus.Stopped Then
                    ' If the stop does not finish within the timeout, WaitForStatus throws, and
                    ' the start is never attempted.
                    svc.WaitForStatus(ServiceControllerStatus.Stopped, ts)
                End If

                Dim now As Integer = Environment.TickCount
                ' With a 10000 ms timeout and a stop that takes 4000 ms, the start gets 6000 ms.
                ' If stopping used the whole budget, the value is zero or less, so the start is
                ' issued without waiting. The Boolean result is ignored.
                Await StartServiceAsync(serviceName, timeoutMilliseconds - (now - tc), silentMode, profileName)

            Catch ex As Exception
                ReportError(My.Resources.ServiceDaemonResources.RestartingMyriadManagementServiceText, ex, silentMode)
            End Try
        End Using

    End Function

End Module
