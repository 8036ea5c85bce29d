Imports GaldeLio.MyriadDatabaseCore6.OCP

' Output classes that the station and the output loaders name but whose code is not in the repo.

Namespace Outputs

    ' The periodic update (OCPStation.UpdateOutputsAsync) picks outputs of these types and leaves
    ' ArtProgOutput out; nothing creates any of them, so those tests never match.
    Public MustInherit Class SerialDaBOutput : Inherits OcpOutputBase : End Class
    Public MustInherit Class TcpOutput : Inherits OcpOutputBase : End Class
    Public MustInherit Class SerialOutputPeriod : Inherits OcpOutputBase : End Class
    Public MustInherit Class MiniDaBOutputPeriod : Inherits OcpOutputBase : End Class
    Public MustInherit Class VisualConfig : Inherits OcpOutputBase : End Class
    Public MustInherit Class FileOutput : Inherits OcpOutputBase : End Class
    Public MustInherit Class ArtProgOutput : Inherits OcpOutputBase : End Class

    ''' <summary>
    ''' An Arqiva DAB output, created for ArqivaDAB rows and settings. Its sending code is not in
    ''' the repo, so it holds its settings and sends nothing (the base update does no work).
    ''' </summary>
    Public Class ArqivaDABOutput
        Inherits OcpOutputBase

        Public Sub New()
            Settings = New MyriadDatabaseCore6.OCP.Outputs.ArqivaDABOutputSettings()
        End Sub

        Public Shadows Property Settings As MyriadDatabaseCore6.OCP.Outputs.ArqivaDABOutputSettings
            Get
                Return CType(MyBase.Settings, MyriadDatabaseCore6.OCP.Outputs.ArqivaDABOutputSettings)
            End Get
            Set(value As MyriadDatabaseCore6.OCP.Outputs.ArqivaDABOutputSettings)
                MyBase.Settings = value
            End Set
        End Property

        Public Overrides ReadOnly Property OutputType As OutputTypeEnum
            Get
                Return OutputTypeEnum.ArqivaDAB
            End Get
        End Property

    End Class

    ' DABOutput's comms-log helper, which its handlers call and the repo does not hold: one debug line.
    Partial Public Class DABOutput
        Private Sub Return_DebugLine(text As String)
            ___BRDebug.Append($"DAB {Settings?.Host}: {text}")
        End Sub
    End Class

End Namespace
