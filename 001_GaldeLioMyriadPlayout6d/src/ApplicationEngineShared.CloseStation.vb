' Closes one open station by stopping its engines in a fixed order and then taking it out of the
' application's set of active stations, returning whether the close went ahead. A running Qae
' blocks the close unless the application is shutting down or the reason is StationNotFound.
' Teardown runs through the Qae, the auto player, external connections, the split manager, on-air
' control, the station's own media engine and its connections. Only then is the closure sent to
' the shared web service host, the station removed from ActiveStations and terminated. A station
' not in ActiveStations counts as already closed and returns True.
Option Strict On
Option Explicit On
Option Infer On

Imports System.ComponentModel
Imports System.Threading.Tasks

Imports GaldeLio.Common6
Imports GaldeLio.Common6.Debugging
Imports GaldeLio.Common6.Extensions
Imports GaldeLio.Common6.Security.Encryption
Imports GaldeLio.Common6.UI
Imports GaldeLio.Common6.UI.ModuleBase
Imports GaldeLio.Common6.UI.Themes
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.Licensing6
Imports GaldeLio.Licensing6.Myriad
Imports GaldeLio.Multimedia6.DataObjects
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Configuration
Imports GaldeLio.MyriadCore6.Constants
Imports GaldeLio.MyriadCore6.Events.Args
Imports GaldeLio.MyriadCore6.ExceptionHandling
Imports GaldeLio.MyriadCore6.Security
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Configuration
Imports GaldeLio.MyriadDatabaseCore6.Constants
Imports GaldeLio.MyriadDatabaseCore6.Enums
Imports GaldeLio.MyriadDatabaseCore6.Models.MyriadTables
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Audio
Imports GaldeLio.MyriadPlayoutCore6.AutoPlayer
Imports GaldeLio.MyriadPlayoutCore6.CartWall
Imports GaldeLio.MyriadPlayoutCore6.Configuration
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Constants
Imports GaldeLio.MyriadPlayoutCore6.Events.Args
Imports GaldeLio.MyriadPlayoutCore6.Extensions
Imports GaldeLio.MyriadPlayoutCore6.MixMinusHelper
Imports GaldeLio.MyriadPlayoutCore6.OnAir
Imports GaldeLio.MyriadPlayoutCore6.QaeEngine
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports GaldeLio.MyriadCore6.Telemetry

Imports GaldeLio.MyriadDatabaseCore6.Models.MyriadTables.MyriadTableCore

Partial Public Class Application
    Inherits System.Windows.Application
    Implements IAppCallback
    Implements INotifyPropertyChanged

#Region "Shared Code"

#Region "Exit code"

    ''' <summary>
    ''' Close an active station
    ''' </summary>
    ''' <param name="activeStation">The station to close</param>
    ''' <param name="reason">An enumeration describing the reason this method was called.</param>
    ''' <remarks>This method should close all station engines. 
    ''' If a station is playing then this method should fail.
    ''' </remarks>
    Friend Async Function CloseStationAsync(activeStation As ActiveStationInfo, reason As CloseStationReasonEnum, shuttingDown As Boolean) As Task(Of Boolean)
        ' Pairs with the ExitMethod2 calls on the exit paths below.
        DebugMode.EnterMethod2()

        If (activeStation Is Nothing) Then
            DebugMode.ExitMethod2("Not a valid station")
            ' A null station is one of the two cases that return False.
            Return False
        End If

        ' The id is taken once so it stays usable for the lookup, the notification and the removal
        ' after the local reference is cleared.
        Dim stationId As Integer = activeStation.StationInfo.StationId

        ' Don't try to close the station if it is running!
        If (Not shuttingDown AndAlso reason <> CloseStationReasonEnum.StationNotFound) Then
            ' If there is no Qae, the null-conditional chain yields Nothing, which If treats as
            ' False, so the close goes on. For example, with shuttingDown False, reason not
            ' StationNotFound and the Qae running, this returns False with nothing torn down.
            If activeStation?.Qae?.QaeState.IsRunning Then
                Return False
            End If
        End If

        ' The metrics event is recorded before the ActiveStations check, so a close attempt on a
        ' station that isn't open is still counted.
        Dim currentApp As Application = My.Application

        'update current app metrics tracking (ELK)
        currentApp.AppMetrics.TrackEvent("CloseStation", Metrics.GetPropertiesFromPairsArray("reason", reason.ToString()))

        ' If the station isn't opened dont attempt to close it.
        If (Not currentApp.ActiveStations.ContainsKey(stationId)) Then
            DebugMode.ExitMethod2(DatabaseResources.StationNotOpenText)
            ' Returning True lets callers treat a station that isn't open as already closed.
            Return True
        End If

        Dim station As ActiveStationInfo = activeStation

        If (station.Qae IsNot Nothing) Then
            ' Given the guard above, a running Qae can only reach this point when shutting down or
            ' when the reason is StationNotFound.
            If station.Qae.QaeState.IsRunning Then
                ' The Qae is moved to standby with the ClosingStation reason before TerminateQae
                ' is called.
                station.Qae.ChangeToStandbyMode(IQae.ChangeModeReasonEnum.ClosingStation, True)
                station.Qae.TerminateQae()
            End If
            ' The cast needs MyriadLog to be the concrete MyriadLog type, or it throws
            ' InvalidCastException. It clears the log's Qae state along with station.Qae.
            DirectCast(station.MyriadLog, MyriadDatabaseCore6.MyriadLog).QaeState = Nothing
            station.Qae = Nothing
        End If

        If (station.AutoPlayerContext IsNot Nothing) Then
            If (station.AutoPlayerContext.AutoPlayerEngine IsNot Nothing) Then
                ' Stopping is awaited in full before the engine is disposed and its reference
                ' dropped.
                Await station.AutoPlayerContext.AutoPlayerEngine.StopAsync()
                station.AutoPlayerContext.AutoPlayerEngine.Dispose()
                station.AutoPlayerContext.AutoPlayerEngine = Nothing
            End If

            station.AutoPlayerContext = Nothing
        End If

        If (station.ExternalConnections IsNot Nothing) Then
            For Each connection As MyriadConnectionBase In station.ExternalConnections
                ' Connections are shut down one at a time, each awaited in turn, before the list
                ' is cleared.
                Await connection.ShutdownAsync()
            Next

            station.ExternalConnections?.Clear()
        End If

        If (station.SplitManager IsNot Nothing) Then
            ' The manager is shut down before its remote split master connection is dropped. That
            ' connection only exists on the concrete SplitManager type.
            Await station.SplitManager.ShutdownAsync()
            If (TypeOf station.SplitManager Is SplitManager) Then
                Dim stationSplitManager = CType(station.SplitManager, SplitManager)

                If (stationSplitManager.RemoteSplitMasterConnection IsNot Nothing) Then
                    Await stationSplitManager.RemoteSplitMasterConnection.DisconnectAsync()
                End If

                stationSplitManager = Nothing
            End If

            station.SplitManager = Nothing
        End If

        If (station.OnAir IsNot Nothing) Then
            If station.OnAir.IsController Then
                ' Control is released only if this station holds it. Database notifications are
                ' then turned off before the reference is dropped.
                station.OnAir.ReleaseOnAirControl(OnAirControl.ReleaseReasonEnum.ClosingStation, False)
            End If

            station.OnAir.DatabaseNotificationsEnabled = False
            station.OnAir = Nothing
        End If

        If (station.MediaEngine IsNot My.Application.MediaEngine) Then
            ' We dont want to terminate the global media engine if the station uses it.
            Await TerminateMediaEngineAsync(station.MediaEngine)
            station.MediaEngine = Nothing
        End If

        ' The station's own connections are closed last, after every engine above has stopped.
        Await station.CloseConnectionsAsync()

        station = Nothing

        ' The notification is sent only when a shared web service host exists, and it goes out
        ' before the station is removed.
        SharedWebServiceHost?.SendStationClosed(stationId)

        ' Remove from the active stations.
        currentApp.RemoveActiveStation(stationId)

        If shuttingDown Then
            ' Message boxes are suppressed only on the shutdown path, before Terminate runs.
            currentApp.SuppressApplicationMessageBoxes = True
        End If

        ' Terminate runs on the parameter, since the local reference was already cleared, and
        ' after the station has left ActiveStations.
        activeStation.Terminate()

        DebugMode.ExitMethod2()

        Return True
    End Function

#End Region

#End Region

End Class
