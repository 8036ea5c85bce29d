' Serves the playout engine's SignalR calls to restore a deleted log item, take or release on-air
' control, read on-air status and fetch favourites sets. Each method checks authentication before
' touching any shared state, rejecting unauthenticated callers with a failure result that carries
' a resource message. It then walks shared application state (database, the selected station, that
' station's log or on-air system, the favourites model) in dependency order. Missing state yields
' a result wrapper holding False or a default value plus a message, not an exception. Apart from
' the log restore, nothing here awaits real work, so the returned tasks complete synchronously.
Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Connections.SignalR
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayout6d.My.Resources
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports Microsoft.AspNet.SignalR.Hubs

Namespace Connections.SignalR


    Partial Public Class PlayoutManager
        Inherits EngineManagerBase(Of IPlayoutManagerCallback)
        Implements IPlayoutManager


#Region "Log Methods"

        '  Restore a previously deleted item to the log
        Public Async Function LogRestoreLogItem(reference As Integer) As Task(Of BooleanResult) Implements IPlayoutManager.LogRestoreLogItem
            ' The event is tracked before the authentication check, so rejected calls are counted
            ' as well.
            MetricsWatcher.TrackEvent("LogRestoreLogItemAsync")

            If Not Me.IsAuthenticated() Then
                Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
            End If

            ' The null-conditional means a missing application object is treated the same as no
            ' open database. The checks run from database to station to log, and each missing link
            ' gives False with its own message.
            If My.Application?.MyriadDatabase Is Nothing Then
                Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)
            End If

            Dim selectedStation = Me.GetSelectedStation()
            If selectedStation Is Nothing Then
                Return New BooleanResult(False, DatabaseResources.StationNotOpenText)
            End If

            Dim selectedLog = selectedStation.MyriadLog
            If selectedLog Is Nothing Then
                Return New BooleanResult(False, PlayoutStringResources.NoLogOpenText)
            End If

            ' The restore is the only real asynchronous step here. Its Boolean outcome becomes the
            ' result with no message, so a False from the log itself can be told apart from the
            ' earlier failures, which always carry text.
            Dim logRestoreItemOK = Await selectedLog.RestoreItemAsync(reference, True)
            Return New BooleanResult(logRestoreItemOK)

        End Function

#End Region

#Region "On Air Control"

        ''' <summary>
        ''' Unlike the log restore, no database check is made; only a selected station with an
        ''' on-air system is required.
        ''' </summary>
        Public Async Function OnAirControlRequest() As Task(Of BooleanResult) Implements IPlayoutManager.OnAirControlRequest
            MetricsWatcher.TrackEvent("OnAirControlRequest")

            If Not Me.IsAuthenticated() Then
                ' This is the method's only Await, on an already completed task, so every path
                ' runs synchronously.
                Await Task.CompletedTask
                Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
            End If

            Dim selectedStation = Me.GetSelectedStation
            ' OrElse short-circuits, so OnAir is never read when no station is selected.
            If selectedStation Is Nothing OrElse selectedStation.OnAir Is Nothing Then
                Return New BooleanResult(False, PlayoutStringResources.StationNotFoundNoOnairSystemText)
            End If

            ' The Boolean returned by the request is passed straight through, so False means the
            ' on-air system refused control rather than a missing station.
            Return New BooleanResult(selectedStation.OnAir.RequestOnAirControl(OnAirControl.RequestReasonEnum.Silent, True))

        End Function

        Public Async Function OnAirControlRelease() As Task(Of BooleanResult) Implements IPlayoutManager.OnAirControlRelease
            MetricsWatcher.TrackEvent("OnAirControlRelease")

            If Not Me.IsAuthenticated() Then
                Await Task.CompletedTask
                Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
            End If

            Dim selectedStation = Me.GetSelectedStation
            If selectedStation Is Nothing OrElse selectedStation.OnAir Is Nothing Then
                Return New BooleanResult(False, PlayoutStringResources.StationNotFoundNoOnairSystemText)
            Else
                ' The release call's outcome is not inspected, so success is reported whenever a
                ' station with an on-air system exists.
                selectedStation.OnAir.ReleaseOnAirControl(OnAirControl.ReleaseReasonEnum.Silent, True)
                Return New BooleanResult(True)
            End If

        End Function

        ''' <summary>
        ''' No metrics event is tracked here, unlike the other on-air methods. On failure the value
        ''' is StatusEnum.Error together with a message, so a caller must look at the message to
        ''' tell a failed call from a genuine Error status.
        ''' </summary>
        Public Async Function OnAirControlGetStatus() As Task(Of ObjectResult(Of OnAirControl.StatusEnum)) Implements IPlayoutManager.OnAirControlGetStatus

            If Not Me.IsAuthenticated() Then
                Await Task.CompletedTask
                Return New ObjectResult(Of OnAirControl.StatusEnum)(OnAirControl.StatusEnum.Error, GeneralResources.NotAuthenticatedText)
            End If

            Dim selectedStation = Me.GetSelectedStation
            If selectedStation Is Nothing OrElse selectedStation.OnAir Is Nothing Then
                Return New ObjectResult(Of OnAirControl.StatusEnum)(OnAirControl.StatusEnum.Error, PlayoutStringResources.StationNotFoundNoOnairSystemText)
            Else
                Return New ObjectResult(Of OnAirControl.StatusEnum)(selectedStation.OnAir.Status)
            End If

        End Function

#End Region


#Region "Favourites methods"

        ' Return the selected Favourites Set
        Public Async Function FavouritesGetCurrentSet() As Task(Of ObjectResult(Of FavouritesSet)) Implements IPlayoutManager.FavouritesGetCurrentSet
            ' Each return path has a matching exit trace, and the exit text (empty or the
            ' not-authenticated message) records which path was taken.
            ___BRDebug.EnterMethod2(DebugMode.WebService, "", "FavouritesGetCurrentSet", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 1491)

            If Not Me.IsAuthenticated() Then
                Await Task.CompletedTask
                ___BRDebug.ExitMethod2(DebugMode.WebService, GeneralResources.NotAuthenticatedText, "FavouritesGetCurrentSet", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 1497)
                Return New ObjectResult(Of FavouritesSet)(Nothing, GeneralResources.NotAuthenticatedText)
            End If

            ___BRDebug.ExitMethod2(DebugMode.WebService, "", "FavouritesGetCurrentSet", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 1501)
            ' If the application or its favourites model is missing, the chain yields Nothing,
            ' which is wrapped with no message. FavouritesGetSetsList reports that same case with
            ' a not-found message.
            Return New ObjectResult(Of FavouritesSet)(My.Application?.Favourites?.CurrentSet)

        End Function


        ' Return a list of Favourites Sets of the specified type
        Public Async Function FavouritesGetSetsList(setsType As DbCoreShared.FavouritesTypeEnum) As Task(Of ObjectResult(Of FavouritesSetList)) Implements IPlayoutManager.FavouritesGetSetsList

            ___BRDebug.EnterMethod2(DebugMode.WebService, "", "FavouritesGetSetsList", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 1507)

            ' Check that current user is authenticated
            If Not Me.IsAuthenticated() Then
                Await Task.CompletedTask
                ___BRDebug.ExitMethod2(DebugMode.WebService, GeneralResources.NotAuthenticatedText, "FavouritesGetSetsList", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 1514)
                Return New ObjectResult(Of FavouritesSetList)(Nothing, GeneralResources.NotAuthenticatedText)
            End If

            ' A missing favourites model gives Nothing plus the not-found message, so the Select
            ' below can read favs without a further null check.
            If My.Application.Favourites Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.WebService, "no Favourites model", "FavouritesGetSetsList", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 1519)
                Return New ObjectResult(Of FavouritesSetList)(Nothing, FavouritesResources.NoFavouritesFoundText)
            End If

            Dim favs = My.Application.Favourites

            ' Each known type maps to one list property of the model; for example, Network returns
            ' favs.NetworkSets, and the exit trace records which branch was used.
            Select Case setsType
                Case DbCoreShared.FavouritesTypeEnum.Personal
                    ___BRDebug.ExitMethod2(DebugMode.WebService, "Returning Personal Sets", "FavouritesGetSetsList", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 1526)
                    Return New ObjectResult(Of FavouritesSetList)(favs.PersonalSets)
                Case DbCoreShared.FavouritesTypeEnum.Shared
                    ___BRDebug.ExitMethod2(DebugMode.WebService, "Returning Shared Sets", "FavouritesGetSetsList", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 1530)
                    Return New ObjectResult(Of FavouritesSetList)(favs.SharedSets)
                Case DbCoreShared.FavouritesTypeEnum.Network
                    ___BRDebug.ExitMethod2(DebugMode.WebService, "Returning Network Sets", "FavouritesGetSetsList", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 1534)
                    Return New ObjectResult(Of FavouritesSetList)(favs.NetworkSets)
                ' For an unrecognised type the task's result is Nothing itself rather than an
                ' ObjectResult, so callers must check for Nothing before reading a value or
                ' message.
                Case Else
                    ___BRDebug.ExitMethod2(DebugMode.WebService, "Unknown Set Type", "FavouritesGetSetsList", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Connections\WebService\SignalR\PlayoutManager.vb", 1538)
                    Return Nothing
            End Select

        End Function


#End Region

    End Class


End Namespace
