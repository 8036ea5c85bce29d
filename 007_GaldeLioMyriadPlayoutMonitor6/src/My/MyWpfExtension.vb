' Visual Basic's WPF template module: My.Application is this program's Application class and
' My.Computer the local computer, as the code behind expects.
Namespace My

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Module MyWpfExtension

        Private ReadOnly s_Computer As New Global.System.Lazy(Of Global.Microsoft.VisualBasic.Devices.Computer)

        <Global.System.ComponentModel.Design.HelpKeyword("My.Application")>
        Friend ReadOnly Property Application As Global.GaldeLio.MyriadPlayoutMonitor6.Application
            Get
                Return CType(Global.System.Windows.Application.Current, Global.GaldeLio.MyriadPlayoutMonitor6.Application)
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
