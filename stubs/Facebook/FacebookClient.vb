' Stand-in for the Facebook SDK for .NET (Facebook), which no registry serves here: the Graph API
' client that part 003's Facebook poster calls. Facebook cannot be reached from here: what is posted
' is kept in memory, and reads answer an empty JSON object, since nothing here wrote them.
Namespace Facebook

    Public Class FacebookClient

        ''' <summary>Each post made: the path and its parameters.</summary>
        Public Shared ReadOnly Property Posts As New List(Of KeyValuePair(Of String, Object))

        Public ReadOnly Property AccessToken As String

        Public Sub New()
        End Sub

        Public Sub New(accessToken As String)
            Me.AccessToken = accessToken
        End Sub

        Public Function [Get](path As String) As Object
            Return "{}"
        End Function

        Public Function [Get](Of T)(path As String) As T
            Return CType(CObj("{}"), T)
        End Function

        Public Function Post(path As String, parameters As Object) As Object
            SyncLock Posts
                Posts.Add(New KeyValuePair(Of String, Object)(path, parameters))
            End SyncLock
            Return "{}"
        End Function

    End Class

    ''' <summary>An image sent with a post.</summary>
    Public Class FacebookMediaStream
        Public Property ContentType As String
        Public Property FileName As String
        Public Property Value As IO.Stream
        Public Function SetValue(value As IO.Stream) As FacebookMediaStream
            Me.Value = value
            Return Me
        End Function
    End Class

End Namespace
