' Visual Basic's WPF template module: My.Application is this program's Application class (with the
' template's Info property for the assembly's title, name, version and folder) and My.Computer the
' local computer, as the code behind expects.
Namespace My

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Module MyWpfExtension

        Private ReadOnly s_Computer As New Global.System.Lazy(Of Global.Microsoft.VisualBasic.Devices.Computer)

        <Global.System.ComponentModel.Design.HelpKeyword("My.Application")>
        Friend ReadOnly Property Application As Global.GaldeLio.MyriadServiceSettings6.Application
            Get
                Return CType(Global.System.Windows.Application.Current, Global.GaldeLio.MyriadServiceSettings6.Application)
            End Get
        End Property

        <Global.System.ComponentModel.Design.HelpKeyword("My.Computer")>
        Friend ReadOnly Property Computer As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer.Value
            End Get
        End Property

    End Module

End Namespace

Partial Class Application

    Private ReadOnly _Info As New Global.System.Lazy(Of Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo)(
        Function() New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly()))

    ''' <summary>The program's assembly: title, name, version, folder.</summary>
    Friend ReadOnly Property Info As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Return _Info.Value
        End Get
    End Property

End Class
