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
    ''' the repo, so it holds its settings, sends nothing and fails each update saying so.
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

        Protected Overrides Function DoUpdateOutputWorkAsync(updateMode As ForceUpdateModeEnum, ct As Threading.CancellationToken) As Task
            Return Task.FromException(New Exception("Nothing was sent: this build has no Arqiva DAB sending code."))
        End Function

    End Class

    ' DABOutput's comms-log helper, which its handlers call and the repo does not hold: one debug line.
    Partial Public Class DABOutput
        Private Sub Return_DebugLine(text As String)
            ___BRDebug.Append($"DAB {Settings?.Host}: {text}")
        End Sub
    End Class

End Namespace
