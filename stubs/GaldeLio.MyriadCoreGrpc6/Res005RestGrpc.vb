' Stand-in for the maker's GaldeLio.MyriadCoreGrpc6 library (not served by any registry): the request
' to connect a playout to a live engine, which part 005's Station controller takes from its caller
' and posts on to the playout's Web API. Its fields are kept as the caller sent them (JSON in, JSON out).
Namespace GaldeLio.MyriadCoreGrpc6

    Public Class ConnectToLiveEngineRequest
        <Newtonsoft.Json.JsonExtensionData>
        Public Property Fields As New Dictionary(Of String, Newtonsoft.Json.Linq.JToken)
    End Class

End Namespace
