' Stand-in for the maker's GaldeLio.MyriadRemote6.Core library (not served by any registry): the debug
' mode that part 005's log pieces of the remote edit hub trace their methods under.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadRemote6.Core

    Public NotInheritable Class RESDebugEventCodes
        Public Const ConnectionSrLogsMethods As DebugMode = DebugMode.Log
    End Class

End Namespace

