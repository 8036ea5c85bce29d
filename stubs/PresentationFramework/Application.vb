' Stand-in for WPF's PresentationFramework (System.Windows.Application and MessageBox): Mono has no
' WPF, so without it nothing that names a part's WPF Application class can run. It holds the
' application object model the daemons' code uses (the current application, its Startup and Exit
' events, Run and Shutdown) and a MessageBox that writes to the console; it shows no window. Run
' runs the thread's dispatcher loop (Mono's WindowsBase Dispatcher) until Shutdown, as WPF does for
' a program without a window. It is not copied beside the programs: runs put its folder on
' MONO_PATH, the tests copy it beside them.
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Threading

<Assembly: AssemblyVersion("4.0.0.0")>

Namespace System.Windows

    Public Delegate Sub StartupEventHandler(sender As Object, e As StartupEventArgs)
    Public Delegate Sub ExitEventHandler(sender As Object, e As ExitEventArgs)

    Public Class StartupEventArgs
        Inherits EventArgs

        Public ReadOnly Property Args As String() = {}

    End Class

    Public Class ExitEventArgs
        Inherits EventArgs

        Public Property ApplicationExitCode As Integer

        Public Sub New(exitCode As Integer)
            ApplicationExitCode = exitCode
        End Sub

    End Class

    Partial Public Class Application
        Inherits Threading.DispatcherObject

        ''' <summary>The first application object made in this process.</summary>
        Public Shared ReadOnly Property Current As Application

        Public Shared Property ResourceAssembly As Assembly

        Public Event Startup As StartupEventHandler
        Public Event [Exit] As ExitEventHandler

        Public Sub New()
            If _Current Is Nothing Then _Current = Me
            If ResourceAssembly Is Nothing Then ResourceAssembly = [GetType]().Assembly
        End Sub

        ''' <summary>The frame Run pushes on the dispatcher; Shutdown ends it.</summary>
        Private ReadOnly _MainFrame As New DispatcherFrame

        ''' <summary>
        ''' Runs the dispatcher loop of this thread: Startup is raised first on it, then what is posted
        ''' to the dispatcher (and what awaits on it: the loop is the thread's synchronization context)
        ''' runs on it, until Shutdown. Returns the exit code given to Shutdown.
        ''' </summary>
        Public Function Run() As Integer
            Dim loopDispatcher = Global.System.Windows.Threading.Dispatcher.CurrentDispatcher
            Dim previousContext = SynchronizationContext.Current
            SynchronizationContext.SetSynchronizationContext(New DispatcherLoopContext(loopDispatcher))
            Try
                loopDispatcher.BeginInvoke(DispatcherPriority.Send, New Action(Sub() RaiseEvent Startup(Me, New StartupEventArgs())))
                Global.System.Windows.Threading.Dispatcher.PushFrame(_MainFrame)
            Finally
                ' What is posted from now on finds the loop shut down, as in WPF after Run.
                loopDispatcher.InvokeShutdown()
                SynchronizationContext.SetSynchronizationContext(previousContext)
            End Try
            Return Environment.ExitCode
        End Function

        Public Sub Shutdown()
            Shutdown(0)
        End Sub

        Private _IsShuttingDown As Boolean

        ''' <summary>
        ''' On the application's thread: raises Exit with the code, which becomes the process's exit
        ''' code, and ends Run's loop once what runs on it now has finished; from another thread it is
        ''' posted there. As in WPF, once shutdown has begun, further calls (from Exit's handlers)
        ''' change nothing.
        ''' </summary>
        Public Sub Shutdown(exitCode As Integer)
            Dim appDispatcher = Me.Dispatcher
            If appDispatcher IsNot Nothing AndAlso Not CheckAccess() Then
                appDispatcher.BeginInvoke(DispatcherPriority.Send, New Action(Sub() Shutdown(exitCode)))
                Exit Sub
            End If
            If _IsShuttingDown Then Exit Sub
            _IsShuttingDown = True
            Environment.ExitCode = exitCode
            RaiseEvent [Exit](Me, New ExitEventArgs(exitCode))
            If appDispatcher IsNot Nothing Then
                ' The loop looks at its frame after each operation it runs: this one ends it.
                appDispatcher.BeginInvoke(DispatcherPriority.Send, New Action(Sub() _MainFrame.Continue = False))
            End If
        End Sub

        ''' <summary>Posts continuations to the dispatcher loop (Mono's DispatcherSynchronizationContext is not implemented).</summary>
        Private NotInheritable Class DispatcherLoopContext
            Inherits SynchronizationContext

            Private ReadOnly _Dispatcher As Dispatcher

            Public Sub New(loopDispatcher As Dispatcher)
                _Dispatcher = loopDispatcher
            End Sub

            Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
                _Dispatcher.BeginInvoke(DispatcherPriority.Normal, d, state)
            End Sub

            Public Overrides Function CreateCopy() As SynchronizationContext
                Return New DispatcherLoopContext(_Dispatcher)
            End Function
        End Class

    End Class

    Public Enum MessageBoxButton
        OK = 0
        OKCancel = 1
        YesNoCancel = 3
        YesNo = 4
    End Enum

    Public Enum MessageBoxImage
        None = 0
        [Error] = 16
        Question = 32
        Exclamation = 48
        Information = 64
    End Enum

    Public Enum MessageBoxResult
        None = 0
        OK = 1
        Cancel = 2
        Yes = 6
        No = 7
    End Enum

    ''' <summary>Writes the message to the console and answers OK.</summary>
    Public NotInheritable Class MessageBox

        Public Shared Function Show(messageBoxText As String) As MessageBoxResult
            Return Show(messageBoxText, "", MessageBoxButton.OK, MessageBoxImage.None)
        End Function

        Public Shared Function Show(messageBoxText As String, caption As String, button As MessageBoxButton, icon As MessageBoxImage) As MessageBoxResult
            Console.WriteLine($"{caption}: {messageBoxText}")
            Return MessageBoxResult.OK
        End Function

    End Class

End Namespace
