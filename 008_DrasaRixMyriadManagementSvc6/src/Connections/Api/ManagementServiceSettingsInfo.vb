Namespace Connections.Api

    ''' <summary>
    ''' GetSettings returns this so clients know whether StartMyriadTask will accept requests.
    ''' </summary>
    Public Class ManagementServiceSettingsInfo

        Public Property EnableManualMyriadTaskStart As Boolean

    End Class

End Namespace
