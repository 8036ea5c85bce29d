' Plays a media item on request, handles console Ctrl+C, and closes the directory database.
' Command items go to the command processor, and any other item goes to the shared playout core
' after its missing engine, database and station are filled in from the application's own. Ctrl+C
' cancels the main token and starts shutdown on the dispatcher instead of letting the process end.
' Database closing is fire-and-forget, and any error it raises is swallowed.
#Region " Option Statements "
Option Strict On
Option Explicit On
Option Infer Off
#End Region

#Region " Imports "
Imports System.Threading

Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands

Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.Common6
Imports System.Windows
Imports System.Windows.Threading
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports System.Collections.Concurrent

#End Region


''' <summary>Myriad Playout Application</summary>
Partial Public Class Application
    Inherits System.Windows.Application
    Implements IAppCallback, System.ComponentModel.INotifyPropertyChanged

#Region "Methods"

#Region "QuickPlayMediaItemAsync"


    ''' <summary>
    ''' Returns 0 when there is no item, no processor or no player, or when a command ran. Returns
    ''' -1 when a command did not run during shutdown, and otherwise the player's Reference.
    ''' </summary>
    Public Async Function QuickPlayMediaItemAsync(sender As Object, params As QuickPlayParams, silentMode As Boolean) As Task(Of Integer) Implements IAppCallback.QuickPlayMediaItemAsync

        Debug.EnterMethod()
        If params.Item Is Nothing Then Return Debug.ExitMethod(0, "no params.item")

        If params.Item.ContentType = MediaContentTypesEnum.Command Then
            If _CommandProcessor Is Nothing Then Return Debug.ExitMethod(0, "no command processor")
            Dim Task As Task(Of PerformResult) = _CommandProcessor.PerformMediaItemCommandAsync(params.Item, ProcessorBase.CommandSourceEnum.MediaItem, params.Item.MediaId)
            Await Task
            If Not silentMode Then
                ' Completed, DidNotRunDuringShutdown and Ignored count as acceptable, so no
                ' message is shown for them. Any other result shows a message box unless
                ' silentMode is set.
                If Not Task.Result.Result = PerformResult.ResultEnum.Completed And
                    Not Task.Result.Result = PerformResult.ResultEnum.DidNotRunDuringShutdown And
                    Not Task.Result.Result = PerformResult.ResultEnum.Ignored Then

                    MessageBox.Show(String.Format(My.Resources.CommandInfoResources.CommandDidNotRunCorrectlyResponseFromCommandProcessorWasText,
                                                  vbLf,
                                                  Task.Result.ToString), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                End If
            End If
            Debug.ExitMethod("Command result:" & Task.Result.ToString)
            ' The -1 lets the caller tell a shutdown skip apart from a normal command result.
            Return If(Task.Result.Result = PerformResult.ResultEnum.DidNotRunDuringShutdown, -1, 0)
        Else

            If params.MediaEngine Is Nothing Then params.MediaEngine = _MediaEngine
            If params.MyriadDatabase Is Nothing Then params.MyriadDatabase = CType(MyriadDatabase, MyriadDatabaseBase)
            ' The sending tile's station is preferred, and the first active station is the
            ' fallback.
            If Not params.StationId.HasValue Then
                Dim TileStation As IViewTileStation = TryCast(sender, IViewTileStation)
                If TileStation IsNot Nothing Then
                    ' Max clamps a negative id to 0, so a station id of -1 becomes 0.
                    params.StationId = Max(TileStation.StationId, 0)
                Else
                    params.StationId = Max(GetFirstActiveStationId, 0)
                End If
            End If

            Dim Player As MediaPlayerBase = Await PlayoutCoreShared.QuickPlayMediaItemAsync(params, silentMode)
            If Player Is Nothing Then Return Debug.ExitMethod(0, "no player")

            Debug.ExitMethod("Player:" & CStr(DirectCast(Player, MediaDeviceBase).Reference))
            Return DirectCast(Player, MediaDeviceBase).Reference

        End If

    End Function

#End Region

#Region "CancelKeyPressHandler"

    Private Sub CancelKeyPressHandler(sender As Object, e As ConsoleCancelEventArgs)

        ' Cancelling the event stops the console from ending the process at once, so the orderly
        ' shutdown below can run.
        e.Cancel = True

        Try
            ' The lambda is queued on the dispatcher thread. Any exception raised by Invoke is
            ' ignored.
            DispatchService.Invoke(
                Async Sub()
                    'End the main thread, so shutdown may commence again.
                    MainCTS.Cancel(False)

                    'Call shutdownapplicationasync, SendConsoleCancelResult is ignored because we are parallel.
                    Await ShutdownApplicationAsync(ExitCodesEnum.Success, False)
                End Sub
            )
        Catch ex As Exception
            ' Unimportant ex.
        End Try

    End Sub

#End Region

#Region "CloseDatabaseAsync"

    ''' <summary>
    ''' Callers cannot await this Async Sub, and any failure while closing is discarded.
    ''' </summary>
    Private Async Sub CloseDatabaseAsync()

        Try
            Await DirectoryDatabase.CloseDatabaseAsync(CmdLineSilent)
        Catch
        End Try

    End Sub

#End Region

#End Region

End Class
