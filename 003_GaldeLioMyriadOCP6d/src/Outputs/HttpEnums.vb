' Defines an HTTP protocol, with its URL scheme prefix held in a Description attribute, and a
' request method.
Imports System.ComponentModel
Namespace Outputs
    Public Enum HttpProtocolEnum
        <Description("http://")>
        Http
        <Description("https://")>
        Https
    End Enum

    Public Enum HttpRequestTypeEnum
        [Get]
        Post
    End Enum
End Namespace
