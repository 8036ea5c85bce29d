' One page of stories from JSON: Total, Limit and Offset paging counters, with the stories read
' from the key "item".
Imports System.Collections.Generic
Imports Newtonsoft.Json

Namespace LDRS
Public Class LDRSNewsPacket
    Public Property Total As Integer
    Public Property Limit As Integer
    Public Property Offset As Integer
    <JsonProperty(PropertyName:="item")>
    Public Property Items As List(Of LDRSNewsStory)
End Class
End Namespace
