' Stand-in for Microsoft.AspNet.SignalR.Core (its OWIN dependencies fail to restore here): the
' caller's request, headers and query string that part 005's hub reads when a client connects.
' Plain data: a caller made without a request has no headers, no query values and an empty
' environment.
Imports System.Collections.Specialized

Namespace Microsoft.AspNet.SignalR

    Public Interface INameValueCollection
        Default ReadOnly Property Item(key As String) As String
    End Interface

    Public Interface IRequest
        ReadOnly Property Url As Uri
        ReadOnly Property Headers As INameValueCollection
        ReadOnly Property QueryString As INameValueCollection
        ReadOnly Property Environment As IDictionary(Of String, Object)
    End Interface

    ''' <summary>Names and values (header or query), looked up without regard to case.</summary>
    Public Class NameValues
        Implements INameValueCollection

        Public ReadOnly Property Values As New NameValueCollection(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(key As String) As String Implements INameValueCollection.Item
            Get
                Return Values(key)
            End Get
        End Property
    End Class

    ''' <summary>A request as the host received it.</summary>
    Public Class ServerRequest
        Implements IRequest

        Public Property Url As Uri
        Public ReadOnly Property Headers As New NameValues
        Public ReadOnly Property QueryString As New NameValues
        Public ReadOnly Property Environment As New Dictionary(Of String, Object)

        Private ReadOnly Property IRequest_Url As Uri Implements IRequest.Url
            Get
                Return Url
            End Get
        End Property
        Private ReadOnly Property IRequest_Headers As INameValueCollection Implements IRequest.Headers
            Get
                Return Headers
            End Get
        End Property
        Private ReadOnly Property IRequest_QueryString As INameValueCollection Implements IRequest.QueryString
            Get
                Return QueryString
            End Get
        End Property
        Private ReadOnly Property IRequest_Environment As IDictionary(Of String, Object) Implements IRequest.Environment
            Get
                Return Environment
            End Get
        End Property
    End Class

End Namespace

Namespace Microsoft.AspNet.SignalR.Hubs

    Partial Public Class HubCallerContext

        Public Sub New(connectionId As String, request As IRequest)
            Me.ConnectionId = connectionId
            _Request = request
        End Sub

        Private ReadOnly _Request As IRequest = New ServerRequest

        Public Overridable ReadOnly Property Request As IRequest
            Get
                Return _Request
            End Get
        End Property

        Public Overridable ReadOnly Property Headers As INameValueCollection
            Get
                Return _Request.Headers
            End Get
        End Property

        Public Overridable ReadOnly Property QueryString As INameValueCollection
            Get
                Return _Request.QueryString
            End Get
        End Property

    End Class

End Namespace
