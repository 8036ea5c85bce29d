' One coded entry of a story's Subject list; Guid is ignored by the JSON serializer.
Imports Newtonsoft.Json

Namespace LDRS
Public Class LDRSItemInfo

    Public Property Code As String
    <JsonConverter(GetType(HtmlDecodedStringConverter))>
    Public Property Name As String
    Public Property Lang As String
    Public Property Rel As String

    <JsonIgnore>
    Public Property Guid As String
End Class
End Namespace
