Option Strict On
Option Explicit On 
Option Infer Off

Imports GaldeLio.Common6
Imports GaldeLio.Common6.ProgressControl
Imports GaldeLio.Common6.WPFCommand
Imports GaldeLio.Common6.WPFExtensions
Imports GaldeLio.Licensing6
Imports GaldeLio.Licensing6.FeatureFlags
Imports GaldeLio.Licensing6.UI
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.MyriadPlayoutCore6.UI.Dialogs

Partial Public Class Application
    Inherits System.Windows.Application

#Region "Startup & Shutdown"
    Private Async Function StartApplicationAsync() As Task(Of ExitCodesEnum)
        'Start engine, load config..
        Metrics.SetRaygunUserId(My.Computer.Name)

        AllowedFeatures.MaximumNumberQae = 50
        AllowedFeatures.LicenseType = AllowedFeaturesClass.LicenseTypeEnum.Full


        Dim engineStart As ExitCodesEnum = Await StartEngineAsync(LocationInfo.SoftwareTypeEnum.MyriadPlayoutFull)
        ' Any failing engine start becomes the startup result, and report templates are not
        ' copied.
        If engineStart <> ExitCodesEnum.NoError Then
            ' We should not get here
            Return engineStart
        End If

        DbCoreShared.CopyReportTemplates(My.Application.Info, SharedSettings.FileLocations, False, CmdLineSilent)

        Return ExitCodesEnum.NoError
    End Function

    Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
        ' Set first so ShutdownApplicationAsync does not call Shutdown again from inside this Exit
        ' handler.
        _IsApplicationExiting = True

        ___BRDebug.EnterMethod2(DebugMode.Verbose, String.Format("Exit Code: {0}", e.ApplicationExitCode))
        Console.WriteLine("")
        ' A zero exit code adds nothing to the message; any other code is shown.
        Console.WriteLine(String.Format(My.Resources.GeneralResources.ShuttingDown0Text, If(e.ApplicationExitCode <> 0, String.Format(My.Resources.GeneralResources.CurrentExitCode0Text, e.ApplicationExitCode), "")))
        If _IsShutdown = False Then
            Dim shutdownTask As Task = ShutdownApplicationAsync(CType(e.ApplicationExitCode, ExitCodesEnum), False)
            Dim frame As New System.Windows.Threading.DispatcherFrame()
            ' The frame is ended from an operation on this dispatcher: a loop only looks at its frame
            ' after an operation (Mono's WindowsBase is not woken by Continue alone).
            shutdownTask.ContinueWith(Sub(t As Task) Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Send, New Action(Sub() frame.Continue = False)))
            System.Windows.Threading.Dispatcher.PushFrame(frame)
            shutdownTask.GetAwaiter().GetResult()
        End If
        'OK Now you may exit...
        ___BRDebug.ExitMethod2(DebugMode.Verbose, "")
        Console.WriteLine(My.Resources.GeneralResources.ApplicationExitCompleteText)
    End Sub

    Friend Async Function ShutdownApplicationAsync(exitCode As ExitCodesEnum, Optional remoteShutdownRequest As Boolean = False) As Task

        ___BRDebug.EnterMethod2(DebugMode.Verbose, "")
        Try
            Dim dummy As Boolean = remoteShutdownRequest
        Catch ex As Exception

        End Try

        If _IsShutdown = True Then
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "Already shutdown")
            Exit Function
        End If
        ' Set before the engine is awaited, so a second call arriving during that await returns at
        ' the check above and the engine is stopped only once.
        _IsShutdown = True

        Await ShutdownEngineAsync()

        'Final call to exit me (if we didn't come in from Application_Exit)
        If _IsApplicationExiting = False Then
            Try
                ' Shutdown raises Exit, where Application_Exit finds _IsShutdown already True and
                ' skips a second shutdown.
                Shutdown(CInt(exitCode))
            Catch ex As Exception

            End Try
        End If
        ___BRDebug.ExitMethod2(DebugMode.Verbose, "")

        ' Flushed last so the exit-method entry above reaches the logs.
        ___BRDebug.FlushAsyncLogs()
    End Function
#End Region

End Class
