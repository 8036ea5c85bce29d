' Stand-in for WPF's PresentationFramework (System.Windows.Application and MessageBox), for test
' runs only: Mono has no WPF, so without it nothing that names a part's WPF Application class can
' run. It holds the application object model the daemons' code uses (the current application, its
' Startup and Exit events, Shutdown) and a MessageBox that writes to the console; it shows no
' window and runs no dispatcher loop.
Imports System.Reflection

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

        ''' <summary>Raises Startup and returns; there is no message loop to run.</summary>
        Public Function Run() As Integer
            RaiseEvent Startup(Me, New StartupEventArgs())
            Return 0
        End Function

        Public Sub Shutdown()
            Shutdown(0)
        End Sub

        Private _IsShuttingDown As Boolean

        ''' <summary>
        ''' Raises Exit with the code, which becomes the process's exit code. As in WPF, once shutdown
        ''' has begun, further calls (from Exit's handlers) change nothing.
        ''' </summary>
        Public Sub Shutdown(exitCode As Integer)
            If _IsShuttingDown Then Exit Sub
            _IsShuttingDown = True
            Environment.ExitCode = exitCode
            RaiseEvent [Exit](Me, New ExitEventArgs(exitCode))
        End Sub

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
