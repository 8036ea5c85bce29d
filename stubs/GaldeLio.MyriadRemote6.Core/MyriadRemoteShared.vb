' Stand-in for the maker's GaldeLio.MyriadRemote6.Core library (not served by any registry): names
' shared by the remote edit server (005) and its configuration tool (002).
Namespace GaldeLio.MyriadRemote6.Core

    Public Module MyriadRemoteShared

        ''' <summary>Friendly name and subject (CN) of the remote edit server's certificate.</summary>
        Public Const RESX509Identity6 As String = "MyriadRES6"

        ''' <summary>File name of the configuration tool (part 002) that the server runs.</summary>
        Public Const RESConfigAppName As String = "MyriadRES6Config.exe"

    End Module

End Namespace
