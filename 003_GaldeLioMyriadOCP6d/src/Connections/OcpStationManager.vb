Imports GaldeLio.Common6
Imports GaldeLio.Common6.Constants
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.DataSources
Imports GaldeLio.MyriadCore6.NowPlaying
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Database
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Player
Imports GaldeLio.MyriadOCP6d.OCP
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.Ocp
Imports Microsoft.AspNet.SignalR

Namespace Connections
    ''' <summary>
    ''' SignalR hub that remote controllers call to push playout state into OCP stations, with
    ''' callbacks typed by IOcp6Callback. Each entry point looks up its station by StationReference,
    ''' ignoring case, and takes the first match. Changes to station info are made while holding
    ''' that station's UpdatingInfoSemaphore, so concurrent calls for the same station are applied
    ''' one at a time. Most setters queue their work on Task.Run and return at once, so a True
    ''' result means the station was found and the work was scheduled, not that it finished.
    ''' </summary>
    Public Class OcpStationManager
        Inherits Hub(Of IOcp6Callback)
        Implements IOcp6Manager

        ''' <summary>
        ''' Shared across all hub instances, because SignalR builds a new hub object for each call.
        ''' It is changed only through Interlocked because connects and disconnects can run at the
        ''' same time.
        ''' </summary>
        Private Shared _ConnectionCount As Integer = 0

        Public Overrides Function OnConnected() As Task
            ' The count is raised before the base handler runs, so it already includes this
            ' connection.
            Threading.Interlocked.Increment(_ConnectionCount)

            Return MyBase.OnConnected()
        End Function

        ''' <summary>
        ''' Handles OCPStation controller removal.
        ''' </summary>
        ''' <param name="stopCalled">Called when Hub stops.</param>
        ''' <returns>The <see cref="MyBase.OnDisconnected"/></returns>
        Public Overrides Function OnDisconnected(stopCalled As Boolean) As Task
            ' Decremented first so the count drops even if the controller cleanup below throws.
            Threading.Interlocked.Decrement(_ConnectionCount)
            Try
                ' Finds every station whose controller was registered from this connection by
                ' SetControllerInformation. If OcpEngine.Current is Nothing, the expression yields
                ' Nothing and For Each throws; the outer Catch absorbs this, so the base handler
                ' still runs.
                For Each station As OCPStation In OcpEngine.Current?.OCPStations.Where(Function(s) s.ControllerConnectionId = Context.ConnectionId)
                    If station IsNot Nothing Then
                        With station
                            ' This is a blocking wait, so the disconnect handler stalls until any
                            ' update already holding this station's semaphore releases it.
                            .UpdatingInfoSemaphore.Wait
                            Try
                                ' Both fields are cleared together, so the station keeps no
                                ' controller details and no stale connection id that a later
                                ' disconnect could match.
                                .Controller = Nothing
                                .ControllerConnectionId = Nothing
                            Catch ex As Exception
                            Finally
                                .UpdatingInfoSemaphore.Release
                            End Try
                        End With
                    End If
                Next
            Catch ex As Exception

            End Try


            ' Reached on every path, because all exceptions above are swallowed.
            Return MyBase.OnDisconnected(stopCalled)
        End Function


        Public Function SetNowPlaying(stationReference As String, items As List(Of LogItem)) As BooleanResult Implements IOcp6Manager.SetNowPlaying
            Dim Result As New BooleanResult

            ' Matching ignores case, so "abc" finds a station configured as "ABC". If two stations
            ' share a reference, the first one in OCPStations is used.
            Dim TheStation As OCPStation = OcpEngine.Current.OCPStations.Where(Function(s) s.Settings.StationReference.Equals(stationReference, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault

            If TheStation IsNot Nothing Then
                ' Runs in the background without being awaited. The caller gets its result before
                ' the now-playing list is applied.
                Task.Run(Async Sub()
                             With TheStation
                                 Await .UpdatingInfoSemaphore.WaitAsync().ConfigureAwait(False)
                                 Try
                                     ' The flag is set only for the duration of the change. It is
                                     ' reset in Finally, so a failed update cannot leave it stuck
                                     ' on.
                                     .IsBulkChangeActive = True
                                     UpdateStationNowPlaying(TheStation, items)
                                 Catch ex As Exception
                                 Finally
                                     .IsBulkChangeActive = False
                                     .UpdatingInfoSemaphore.Release()
                                 End Try

                                 ' Runs after the semaphore is released, so pushing to the outputs
                                 ' does not block other info updates. Force mode is used so the
                                 ' outputs are refreshed even if the station sees no change.
                                 Await .UpdateOutputsAsync(ForceUpdateModeEnum.Force).ConfigureAwait(False)
                             End With
                         End Sub)

                Result.Result = True
            Else
                Result.FailMessage = My.Resources.DatabaseResources.StationNotFoundText
            End If

            Return Result
        End Function

        ''' <summary>
        ''' Converts each LogItem into an OcpLogItem, keeping the order, and hands the whole list to
        ''' the station. For example, three items become three OcpLogItems in the same order. If
        ''' items is Nothing, an empty list is passed. Exceptions are written to the verbose debug
        ''' log and not rethrown, so callers continue to their Finally and output update.
        ''' </summary>
        Private Shared Sub UpdateStationNowPlaying(theStation As OCPStation, items As List(Of LogItem))
            If theStation IsNot Nothing Then
                Try
                    With theStation
                        Dim OCPLogItems As New List(Of Formats.OcpLogItem)

                        If items IsNot Nothing Then
                            For Each item In items
                                OCPLogItems.Add(New Formats.OcpLogItem(item))
                            Next
                        End If

                        .SetNowPlaying(OCPLogItems)
                    End With
                Catch ex As Exception
                    ___BRDebug.Append(ex.Message, DebugMode.Verbose, DebugIndent.None)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Follows the same pattern as SetNowPlaying: an immediate result, then a background update
        ''' under the semaphore, then a forced output refresh after release. Errors from
        ''' SetShowInfoAsync are logged and do not stop the output refresh.
        ''' </summary>
        Public Function SetCurrentShowInformation(stationReference As String, info As ShowInformation) As BooleanResult Implements IOcp6Manager.SetCurrentShowInformation
            Dim Result As New BooleanResult

            Dim TheStation As OCPStation = OcpEngine.Current.OCPStations.Where(Function(s) s.Settings.StationReference.Equals(stationReference, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault

            If TheStation IsNot Nothing Then
                Task.Run(Async Sub()
                             With TheStation
                                 Await .UpdatingInfoSemaphore.WaitAsync().ConfigureAwait(False)
                                 Try
                                     Await TheStation.SetShowInfoAsync(info)
                                 Catch ex As Exception
                                     ___BRDebug.Append(ex.Message, DebugMode.Verbose, DebugIndent.None)
                                 Finally
                                     .UpdatingInfoSemaphore.Release
                                 End Try


                                 Await TheStation.UpdateOutputsAsync(ForceUpdateModeEnum.Force).ConfigureAwait(False)
                             End With
                         End Sub)
                Result.Result = True
            Else
                Result.FailMessage = My.Resources.DatabaseResources.StationNotFoundText
            End If

            Return Result
        End Function

        ''' <summary>
        ''' Unlike the other setters, this runs synchronously on the calling thread. When the
        ''' station is not found, the result is returned as constructed, with no FailMessage set.
        ''' </summary>
        Public Function SetCurrentUser(stationReference As String, user As MyriadUser) As BooleanResult Implements IOcp6Manager.SetCurrentUser
            Dim Result As New BooleanResult

            Dim TheStation As OCPStation = OcpEngine.Current.OCPStations.Where(Function(s) s.Settings.StationReference.Equals(stationReference, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault

            If TheStation IsNot Nothing Then
                With TheStation
                    .UpdatingInfoSemaphore.Wait()
                    If user IsNot Nothing Then
                        ' The three permission properties are cleared on the passed object before
                        ' it is stored, so the station holds the user without permission data.
                        user.PermissionsCollection = Nothing
                        user.MyriadPermissions = Nothing
                        user.DirectoryPermissions = Nothing
                    End If

                    .ApplicationUser = user
                    .UpdatingInfoSemaphore.Release()
                    Result.Result = True
                End With
            End If

            Return Result
        End Function

        ''' <summary>
        ''' The IsEnabled check happens inside the background task. A disabled but existing station
        ''' still returns True, and no post is made.
        ''' </summary>
        Public Function SendSocialMessage(stationReference As String, destinations As String, message As String, source As SendSocialMessageSourceEnum) As BooleanResult Implements IOcp6Manager.SendSocialMessage
            Dim Result As New BooleanResult

            Dim TheStation As OCPStation = OcpEngine.Current.OCPStations.Where(Function(s) s.Settings.StationReference.Equals(stationReference, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault

            If TheStation IsNot Nothing Then
                Task.Run(Async Sub()
                             If TheStation.Settings.IsEnabled Then
                                 With TheStation
                                     Await .UpdatingInfoSemaphore.WaitAsync().ConfigureAwait(False)
                                     Try
                                         ' Exceptions from the post are swallowed; the Finally
                                         ' still frees the semaphore for other updates.
                                         Await .DoSocialPostAsync(destinations, message, True).ConfigureAwait(False)
                                     Catch ex As Exception

                                     Finally
                                         .UpdatingInfoSemaphore.Release()
                                     End Try
                                 End With
                             End If
                         End Sub)

                Result.Result = True
            Else
                Result.FailMessage = My.Resources.DatabaseResources.StationNotFoundText
            End If

            Return Result
        End Function

        ''' <summary>
        ''' Records which controller, and which connection, drives the station. OnDisconnected
        ''' relies on the stored ConnectionId to clear these fields when that connection drops.
        ''' </summary>
        Public Function SetControllerInformation(stationReference As String, controllerInformation As LocationInfo) As BooleanResult Implements IOcp6Manager.SetControllerInformation
            Dim Result As New BooleanResult

            Dim TheStation As OCPStation = OcpEngine.Current.OCPStations.Where(Function(s) s.Settings.StationReference.Equals(stationReference, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault

            If TheStation IsNot Nothing Then
                Task.Run(Async Sub()
                             With TheStation
                                 ' Here the semaphore is taken with a blocking Wait on the
                                 ' background task, rather than WaitAsync as elsewhere.
                                 .UpdatingInfoSemaphore.Wait()
                                 Try
                                     .Controller = controllerInformation
                                     .ControllerConnectionId = Context.ConnectionId
                                 Catch ex As Exception

                                 Finally
                                     .UpdatingInfoSemaphore.Release()
                                 End Try
                             End With
                         End Sub)
                Result.Result = True
            Else
                Result.FailMessage = My.Resources.DatabaseResources.StationNotFoundText
            End If

            Return Result
        End Function

        ''' <summary>
        ''' Applies the user, the show information and the now-playing list under a single semaphore
        ''' hold and a single bulk flag, then refreshes the outputs once instead of three times. The
        ''' order matters: if SetShowInfoAsync throws, the now-playing update is skipped, but the
        ''' flag is still reset and the lock released.
        ''' </summary>
        Public Function SetAllInformation(stationReference As String, currentUser As MyriadUser, info As ShowInformation, nowPlayingItems As List(Of LogItem)) As BooleanResult Implements IOcp6Manager.SetAllInformation
            Dim TheStation As OCPStation = OcpEngine.Current.OCPStations.Where(Function(s) s.Settings.StationReference.Equals(stationReference, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault

            If TheStation Is Nothing Then
                Return New BooleanResult(False, My.Resources.DatabaseResources.StationNotFoundText)
            End If

            Task.Run(Async Sub()
                         With TheStation
                             Try
                                 Await .UpdatingInfoSemaphore.WaitAsync().ConfigureAwait(False)

                                 .IsBulkChangeActive = True

                                 If currentUser IsNot Nothing Then
                                     ' Permissions are stripped in the same way as in
                                     ' SetCurrentUser before the user is stored.
                                     currentUser.PermissionsCollection = Nothing
                                     currentUser.MyriadPermissions = Nothing
                                     currentUser.DirectoryPermissions = Nothing
                                 End If
                                 .ApplicationUser = currentUser

                                 Await .SetShowInfoAsync(info)

                                 UpdateStationNowPlaying(TheStation, nowPlayingItems)

                             Catch ex As Exception
                                 ___BRDebug.Append(ex.Message, DebugMode.Verbose, DebugIndent.None)

                             Finally
                                 .IsBulkChangeActive = False
                                 .UpdatingInfoSemaphore.Release()
                             End Try

                             Await .UpdateOutputsAsync(ForceUpdateModeEnum.Force).ConfigureAwait(False)
                         End With
                     End Sub)

            ' Returned without waiting for the queued work, so it reports only that the station
            ' exists.
            Return New BooleanResult(True)
        End Function

        ''' <summary>
        ''' Called when the controller is ready to accept commands. Will add the
        ''' calling controller to the group.
        ''' </summary>
        ''' <param name="stationReference">The station to be connected to.</param>
        ''' <returns>A Result Object</returns>
        Public Async Function RegisterForOcpStationCallbacks(stationReference As String) As Task(Of IOcp6Manager.RegisterForCallbacksResult) Implements IOcp6Manager.RegisterForOcpStationCallbacks

            ___BRDebug.EnterMethod2(DebugMode.Verbose, $"stationReference: {stationReference}", "RegisterForOcpStationCallbacks", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadOCPShared6\Connections\SignalR\OcpStationManager.vb", 348)


            Try
                ' The lookup sits inside the Try, so an exception here, such as one raised when no
                ' engine exists, produces a Failed result rather than propagating.
                Dim TheStation As OCPStation = OcpEngine.Current.OCPStations.Where(Function(s) s.Settings.StationReference.Equals(stationReference, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault

                If TheStation Is Nothing Then
                    Dim Message As String = My.Resources.DatabaseResources.StationNotFoundText

                    ___BRDebug.Append(Message, DebugMode.Verbose, DebugIndent.None)

                    ' FatalError marks an unknown station, while Failed below marks an unexpected
                    ' exception, so the controller can tell a bad reference from a transient
                    ' fault.
                    Return New IOcp6Manager.RegisterForCallbacksResult(IOcp6Manager.RegisterForCallbacksResult.RegisterResultEnum.FatalError,
                                                                       My.Resources.DatabaseResources.StationNotFoundText)
                End If

                Dim Message2 As String = $"Registration accepted for callbacks for {stationReference}"
                Console.WriteLine("{0} {1}", ToFixedFormat(DateTime.Now, DateFormatEnum.dfYYYYMMDDHHMMSSFFF), Message2)

                ' The group name comes from the station's own setting, not the caller's string.
                ' Callers that differ only in case therefore join the same group, and callbacks
                ' sent to that group reach every controller of the station.
                Await Groups.Add(Context.ConnectionId, TheStation.Settings.StationReference)

                ' The station's current AggregateStatus is returned so the controller can sync
                ' straight away, without waiting for the next callback.
                Return New IOcp6Manager.RegisterForCallbacksResult(IOcp6Manager.RegisterForCallbacksResult.RegisterResultEnum.OK) With {.CurrentStatus = TheStation.AggregateStatus}

            Catch ex As Exception

                Return New IOcp6Manager.RegisterForCallbacksResult(IOcp6Manager.RegisterForCallbacksResult.RegisterResultEnum.Failed,
                                                               My.Resources.DatabaseResources.FailedToRegisterText)
            Finally
                ' Placed in Finally so the exit trace is written on every return path, including
                ' both error results.
                ___BRDebug.ExitMethod2(DebugMode.Verbose, "", "RegisterForOcpStationCallbacks", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadOCPShared6\Connections\SignalR\OcpStationManager.vb", 373)
            End Try
        End Function
    End Class
End Namespace
