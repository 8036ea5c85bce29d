' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (not served by any registry): what part
' 005's remote playout pieces (ConnectionSr's PlayoutRemote pieces) read from the playout manager client
' beyond the station: the playout's settings and its first custom smart-info report, read from the
' playout (part 001's hub) when the client connects; and the split group and split break answers made from an exception.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo

Namespace GaldeLio.MyriadPlayoutCore6.Connections.SignalR

    Partial Public Class PlayoutManagerClient

        Public Property RemoteSettings As IPlayoutManager.Settings
        Public Property SmartInfoCustomTab1Report As Custom.CustomTabReport

        ''' <summary>Reads the playout's settings and its first custom report; what it does not answer stays unset.</summary>
        Private Async Function ReadRemoteSettingsAsync() As Task
            RemoteSettings = (Await InvokeAsync(Of ObjectResult(Of IPlayoutManager.Settings))("GetSettings"))?.Result
            SmartInfoCustomTab1Report = (Await InvokeAsync(Of ObjectResult(Of Custom.CustomTabReport))("SmartInfoGetCurrentCustomReport", 1))?.Result
        End Function

    End Class

    Partial Public Interface IPlayoutManager

        Partial Class ReadSplitGroupInformationResult
            Public Sub New(ex As Exception)
                MyBase.New(False, ex?.Message)
            End Sub
        End Class

        Partial Class ReadSplitBreakLengthsResult
            Public Sub New(ex As Exception)
                MyBase.New(False, ex?.Message)
            End Sub
        End Class

    End Interface

End Namespace
