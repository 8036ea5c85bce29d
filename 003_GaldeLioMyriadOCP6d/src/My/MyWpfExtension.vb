' Visual Basic's WPF template module (MyType Custom): My.Application is this program's
' Application class, and My.Computer, My.User and My.Log are the runtime's own objects. Application.Info
' gives the assembly's information, as in the template.
Namespace My

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Module MyWpfExtension

        Private ReadOnly s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private ReadOnly s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        Private ReadOnly s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)

        ''' <summary>The application object of the running program.</summary>
        Friend ReadOnly Property Application() As Application
            <Global.System.Diagnostics.DebuggerHidden()>
            Get
                Return CType(Global.System.Windows.Application.Current, Application)
            End Get
        End Property

        ''' <summary>Information about the host computer.</summary>
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            <Global.System.Diagnostics.DebuggerHidden()>
            Get
                Return s_Computer.GetInstance()
            End Get
        End Property

        ''' <summary>The current user.</summary>
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            <Global.System.Diagnostics.DebuggerHidden()>
            Get
                Return s_User.GetInstance()
            End Get
        End Property

        ''' <summary>The application log.</summary>
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            <Global.System.Diagnostics.DebuggerHidden()>
            Get
                Return s_Log.GetInstance()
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
