' Decides whether a station's outputs need refreshing and how, then runs the refresh on all chosen
' outputs at once. UpdateOutputsAsync lets one run through at a time using a semaphore. It clears
' a travel flag whose timeout has passed, and turns a mode of None into a full or periodic-only
' update using the force-update counter and the timestamps. It then gathers the matching outputs
' and awaits their UpdateOutputAsync calls together. When that succeeds it copies
' LastUpdateReceivedUtc into LastSuccessfulUpdateUtc, and the next periodic run requires those two
' to match.
Imports System.ComponentModel
Imports System.Threading
Imports GaldeLio.Common6.Localisation
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadOCP6d.Outputs
Imports GaldeLio.MyriadOCP6d.WebServices.OCP.Admin

Namespace OCP

    Partial Public Class OCPStation
        Implements INotifyPropertyChanged

        Public Async Function UpdateOutputsAsync(updateMode As ForceUpdateModeEnum) As Task
            ' If _UpdateOutputsSemaphore is in use, will skip 
            ' Get Updates if required
            ' Work out the update mode if updateMode = None
            ' Update outputs if required
            ' Reset update status when done

            ___BRDebug.EnterMethod2(DebugMode.Expanded, $"{StationInfo?.StationName} updateMode: {updateMode}")

            ' Waits 500 ms at most, and a run that cannot get the semaphore is dropped rather than
            ' queued, so a caller's request can be lost while another update is running.
            If Not Await _UpdateOutputsSemaphore.WaitAsync(500) Then
                ' Exit method if we couldn't acquire the semaphore
                ___BRDebug.ExitMethod2(DebugMode.Expanded, $"{StationInfo?.StationName} Semaphore not free")
                Exit Function
            End If

            ' Every Exit Function after this point still passes through the Finally, so the
            ' semaphore acquired above is released once on each path.
            Try
                ' Clear TF flag if it has timed out
                If TravelFlagIsActive AndAlso TravelFlagDeactivatePending Then

                    ' For example, a 30 second timeout after deactivation at time T gives T plus
                    ' 30 s, and the flag is cleared on the first run after that moment.
                    Dim autoDeacTime = TravelFlagDeactivatedUtc + TimeSpan.FromSeconds(Settings.TravelFlagTimeout)

                    If autoDeacTime < DateTime.UtcNow Then
                        TravelClearFlag()
                    End If

                End If

                ' This check comes after the travel-flag check, so a disabled station still clears
                ' an expired flag.
                If Not Settings.IsEnabled Then
                    ___BRDebug.Append2(DebugMode.Expanded, $"{StationInfo?.StationName} Station not enabled")
                    Exit Function
                End If

                ' Get Updates from ocp database if required
                ' If Not updating frequently request updated ocp data
                If updateMode = ForceUpdateModeEnum.None Then
                    ' If a force is pending and instant update is on, a full update runs now. If
                    ' instant update is off, the full update waits until UpdateInterval has passed
                    ' since the last received update. With no force pending, an elapsed interval
                    ' gives a periodic sub-outputs-only update.
                    If Interlocked.Read(_ForceUpdateNeeded) > 0 Then
                        If Settings.InstantUpdateIsEnabled Then
                            updateMode = ForceUpdateModeEnum.FullUpdateNow
                        Else
                            If _LastUpdateReceivedUtc + Settings.UpdateInterval < DateTime.UtcNow Then
                                updateMode = ForceUpdateModeEnum.FullUpdateNow
                            End If
                        End If
                    Else
                        If _LastUpdateReceivedUtc + Settings.UpdateInterval < DateTime.UtcNow Then
                            updateMode = ForceUpdateModeEnum.UpdateSubOutputsOnly
                        End If
                    End If
                End If
                ' Still None means nothing is due yet, so outputs are left alone.
                If updateMode = ForceUpdateModeEnum.None Then
                    ___BRDebug.Append2(DebugMode.Expanded, $"{StationInfo?.StationName} updateMode: {updateMode}")
                    Exit Function
                End If

                Dim outputs As New List(Of OcpOutputBase)

                Select Case updateMode

                    Case ForceUpdateModeEnum.UpdateSubOutputsOnly

                        ' Only update the periodic outputs when the last update was applied ( and user has enabled them )

                        If _LastSuccessfulUpdateUtc = _LastUpdateReceivedUtc Then

                            ' Each output category is added only when it is enabled and its period
                            ' is at least 1. Matching timestamps above mean the last received data
                            ' was fully applied.
                            If Settings.UpdateHttpOutputs AndAlso Settings.UpdateHttpOutputsPeriod >= 1 Then
                                outputs.AddRange(Outputs.Where(Function(output) TypeOf output Is SerialDaBOutput OrElse TypeOf output Is HttpOutput OrElse TypeOf output Is TcpOutput))
                            End If

                            If Settings.UpdateSerialOutputs AndAlso Settings.UpdateSerialOutputsPeriod >= 1 Then
                                outputs.AddRange(Outputs.Where(Function(output) TypeOf output Is SerialOutputPeriod))
                            End If

                            If Settings.UpdateDabOutputs AndAlso Settings.UpdateDabOutputPeriod >= 1 Then
                                outputs.AddRange(Outputs.Where(Function(output) TypeOf output Is MiniDaBOutputPeriod))
                                outputs.AddRange(Outputs.Where(Function(output) TypeOf output Is VisualConfig))
                            End If

                            If Settings.UpdateFileOutputs AndAlso Settings.UpdateFileOutputsPeriod >= 1 Then
                                outputs.AddRange(Outputs.Where(Function(output) TypeOf output Is FileOutput))
                            End If

                        Else

                            ' Shouldn't make it here but just on case set flag to update everything
                            updateMode = ForceUpdateModeEnum.FullUpdateNow
                            ' If the last received data was never applied, the run falls back to a
                            ' full update of every output.
                            outputs.AddRange(_Outputs.ToList)

                        End If

                    Case ForceUpdateModeEnum.FullUpdateNow
                        outputs.AddRange(_Outputs.ToList)

                    Case ForceUpdateModeEnum.FullUpdateDelay
                        outputs.AddRange(_Outputs.ToList)

                End Select

                If updateMode <> ForceUpdateModeEnum.FullUpdateNow Then
                    ' Exchange reads the counter and zeroes it in one atomic step. A force request
                    ' that arrived after the earlier Read therefore upgrades this run to a full
                    ' update of every output, and is consumed only once.
                    If Interlocked.Exchange(_ForceUpdateNeeded, 0) > 0 Then
                        updateMode = ForceUpdateModeEnum.FullUpdateNow
                        outputs = _Outputs.ToList
                    End If
                End If

                Select Case updateMode

                    Case ForceUpdateModeEnum.FullUpdateNow, ForceUpdateModeEnum.FullUpdateDelay
                        ' Item data is refreshed before any output is updated, and only for the
                        ' two full modes.
                        UpdateItems()

                End Select

                If outputs.Any Then

                    UpdateInProgress = True

                    ' We may have been setting the _ForceUpdateNeeded flag in the last few moments so reset
                    Interlocked.Exchange(_ForceUpdateNeeded, 0)

                    ' Outputs are grouped by OutputType, but all tasks are started before any is
                    ' awaited, so the groups run concurrently. ArtProgOutput instances are skipped
                    ' here.
                    Dim outputGroups = From outputItem In outputs
                                       Group By outputItem.OutputType Into groupOutputs = Group

                    Dim tasks As New List(Of Task)
                    For Each outputGroup In outputGroups
                        For Each output In outputGroup.groupOutputs.Where(Function(item) TypeOf item IsNot ArtProgOutput)
                            tasks.Add(output.UpdateOutputAsync(updateMode))
                        Next
                    Next
                    ' If any output task fails, the Catch resets UpdateInProgress and
                    ' LastSuccessfulUpdateUtc does not advance. The next periodic run then falls
                    ' back to a full update.
                    Await Task.WhenAll(tasks.ToArray)

                    LastSuccessfulUpdateUtc = LastUpdateReceivedUtc
                    UpdateInProgress = False
                ElseIf _LastSuccessfulUpdateUtc = Date.MinValue Then
                    ___BRDebug.Append2(DebugMode.Expanded, $"{StationInfo?.StationName} No Outputs to update")
                    ' Even with no outputs, the first run marks the received data as applied, so
                    ' later periodic checks can pass.
                    LastSuccessfulUpdateUtc = LastUpdateReceivedUtc
                End If

                If updateMode = ForceUpdateModeEnum.FullUpdateNow Then
                    ' This call is not awaited, so it can still be running after the semaphore is
                    ' released.
                    UpdateArtistInfoCacheAsync()
                End If

            Catch ex As Exception
                UpdateInProgress = False
                ___BRDebug.AppendException2(ex)
            Finally
                _UpdateOutputsSemaphore.Release()
                ___BRDebug.ExitMethod2(DebugMode.Expanded, $"{StationInfo?.StationName} Last update time UTC: {LastSuccessfulUpdateUtc}")
            End Try

        End Function

    End Class

End Namespace
