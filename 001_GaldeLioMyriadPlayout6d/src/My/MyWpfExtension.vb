' Visual Basic's WPF template module (MyType Custom): My.Application is this program's
' Application class (also reached as My.MyWpfExtension.Application), and My.Computer is the runtime's own object.
' Application.Info gives the assembly's information, as in the template.
Namespace My

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Module MyWpfExtension

        Private ReadOnly s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)

        ''' <summary>The application object of the running program.</summary>
        Friend ReadOnly Property Application() As Application
            <Global.System.Diagnostics.DebuggerHidden()>
            Get
                ' Nothing (not a cast error) when the process's current WPF application is another one's.
                Return TryCast(Global.System.Windows.Application.Current, Application)
            End Get
        End Property

        ''' <summary>Information about the host computer.</summary>
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            <Global.System.Diagnostics.DebuggerHidden()>
            Get
                Return s_Computer.GetInstance()
            End Get
        End Property


    End Module

End Namespace

Partial Class Application
    Inherits Global.System.Windows.Application

    ''' <summary>Information about the program's assembly (title, version, ...).</summary>
    <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend ReadOnly Property Info() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <Global.System.Diagnostics.DebuggerHidden()>
        Get
            Return New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
