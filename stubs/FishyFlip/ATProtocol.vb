' Stand-in for FishyFlip (a Bluesky / AT Protocol client), which no registry serves here: the
' members the Bluesky poster (part 005's SocialMedia/BlueSkyPoster.vb, joined by part 003) calls.
' Bluesky cannot be reached from here: signing in succeeds with a session for the identity given,
' posts and list entries are kept in memory and read back, and what nothing wrote reads empty.
Imports System.Threading

Namespace FishyFlip.Models

    ''' <summary>A result that is either a value (T0) or an error (T1).</summary>
    Public Class Result(Of T)
        Public ReadOnly Property AsT0 As T
        Public ReadOnly Property AsT1 As ATError
        Public ReadOnly Property IsT0 As Boolean
            Get
                Return AsT1 Is Nothing
            End Get
        End Property
        Public ReadOnly Property IsT1 As Boolean
            Get
                Return AsT1 IsNot Nothing
            End Get
        End Property
        Public Sub New(value As T)
            AsT0 = value
        End Sub
        Public Sub New([error] As ATError)
            AsT1 = [error]
        End Sub
        Public Sub Switch(onValue As Action(Of T), onError As Action(Of ATError))
            If IsT0 Then onValue(AsT0) Else onError(AsT1)
        End Sub
    End Class

    Public Class ErrorDetail
        Public Property [Error] As String = ""
        Public Property Message As String = ""
    End Class

    Public Class ATError
        Public Property StatusCode As Integer
        Public Property Detail As New ErrorDetail
        Public Overrides Function ToString() As String
            Return $"{StatusCode} {Detail?.Error}"
        End Function
    End Class

    Public Class ATDid
        Public ReadOnly Property Handler As String
        Public Sub New(handler As String)
            Me.Handler = handler
        End Sub
        Public Overrides Function ToString() As String
            Return Handler
        End Function
    End Class

    Public Class ATHandle
        Public ReadOnly Property Handle As String
        Public Sub New(handle As String)
            Me.Handle = handle
        End Sub
        Public Overrides Function ToString() As String
            Return Handle
        End Function
    End Class

    Public Class ATUri
        Public ReadOnly Property Value As String
        Public Sub New(uri As String)
            Value = uri
        End Sub
        Public Shared Function Create(uri As String) As ATUri
            Return New ATUri(uri)
        End Function
        Public Overrides Function ToString() As String
            Return Value
        End Function
    End Class

    Public Class Session
        Public Property Did As ATDid
        Public Property Handle As ATHandle
        Public Property Email As String = ""
    End Class

End Namespace

Namespace FishyFlip.Lexicon.App.Bsky.Richtext

    Public Class Facet
        Public Property ByteStart As Integer
        Public Property ByteEnd As Integer
        Public Property Tag As String
        Public Property Uri As String
        Public Shared Function CreateFacetHashtag(start As Integer, [end] As Integer, tag As String) As Facet
            Return New Facet With {.ByteStart = start, .ByteEnd = [end], .Tag = tag}
        End Function
        Public Shared Function CreateFacetLink(start As Integer, [end] As Integer, uri As String) As Facet
            Return New Facet With {.ByteStart = start, .ByteEnd = [end], .Uri = uri}
        End Function
    End Class

End Namespace

Namespace FishyFlip.Lexicon.App.Bsky.Feed

    Public Class CreatePostOutput
        Public Property Uri As Models.ATUri
        Public Property Cid As String = ""
    End Class

End Namespace

Namespace FishyFlip.Lexicon.App.Bsky.Graph

    Public Class ListView
        Public Property Uri As Models.ATUri
        Public Property Name As String = ""
    End Class

    Public Class GetListsOutput
        Public Property Lists As New List(Of ListView)
    End Class

    Public Class ProfileView
        Public Property Did As Models.ATDid
        Public Property Handle As Models.ATHandle
    End Class

    Public Class ListItemView
        Public Property Subject As ProfileView
    End Class

    Public Class GetListOutput
        Public Property Items As New List(Of ListItemView)
    End Class

End Namespace

Namespace FishyFlip.Lexicon.Com.Atproto.Identity

    Public Class ResolveHandleOutput
        Public Property Did As Models.ATDid
    End Class

End Namespace

Namespace FishyFlip.Lexicon.Com.Atproto.Repo

    Public Class CreateRecordOutput
        Public Property Uri As Models.ATUri
    End Class

End Namespace

Namespace FishyFlip

    Public Class ATProtocolBuilder
        Private _InstanceUrl As Uri = New Uri("https://bsky.social")
        Public Function WithInstanceUrl(url As Uri) As ATProtocolBuilder
            _InstanceUrl = url
            Return Me
        End Function
        ''' <summary>
        ''' The argument is ignored and no session is ever renewed here, unlike FishyFlip, whose
        ''' built client renews the session on its own when this is enabled.
        ''' </summary>
        Public Function EnableAutoRenewSession(enable As Boolean) As ATProtocolBuilder
            Return Me
        End Function
        Public Function Build() As ATProtocol
            Return New ATProtocol(_InstanceUrl)
        End Function
    End Class

    Public Class ATProtocol

        Public ReadOnly Property InstanceUrl As Uri
        Public ReadOnly Property Feed As FeedClient
        Public ReadOnly Property Graph As GraphClient
        Public ReadOnly Property Identity As IdentityClient

        Public Sub New(instanceUrl As Uri)
            Me.InstanceUrl = instanceUrl
            Feed = New FeedClient
            Graph = New GraphClient
            Identity = New IdentityClient
        End Sub

        ''' <summary>
        ''' The password and the auth-factor token are ignored and no server is asked, so a wrong
        ''' password still signs in, where FishyFlip returns an error result when the server refuses
        ''' the sign-in.
        ''' </summary>
        Public Function AuthenticateWithPasswordResultAsync(identifier As String, password As String, Optional authFactorToken As String = Nothing,
                                                            Optional ct As CancellationToken = Nothing) As Task(Of Models.Result(Of Models.Session))
            Dim session As New Models.Session With {.Did = New Models.ATDid($"did:plc:{identifier}"), .Handle = New Models.ATHandle(identifier)}
            Return Task.FromResult(New Models.Result(Of Models.Session)(session))
        End Function

    End Class

    Public Class FeedClient
        ''' <summary>The posts made, kept in memory.</summary>
        Public ReadOnly Property Posts As New List(Of String)
        ''' <summary>
        ''' The facets are dropped and only the text is kept, and the URI is built from the post
        ''' count with an empty Cid, unlike FishyFlip, which returns the record URI and content
        ''' identifier the server assigns.
        ''' </summary>
        Public Function CreatePostAsync(text As String, Optional facets As List(Of Lexicon.App.Bsky.Richtext.Facet) = Nothing,
                                        Optional ct As CancellationToken = Nothing) As Task(Of Models.Result(Of Lexicon.App.Bsky.Feed.CreatePostOutput))
            SyncLock Posts
                Posts.Add(text)
            End SyncLock
            Dim output As New Lexicon.App.Bsky.Feed.CreatePostOutput With {.Uri = New Models.ATUri($"at://post/{Posts.Count}")}
            Return Task.FromResult(New Models.Result(Of Lexicon.App.Bsky.Feed.CreatePostOutput)(output))
        End Function
    End Class

    Public Class GraphClient
        ''' <summary>List entries added, kept in memory: list URI to members' DIDs.</summary>
        Public ReadOnly Property ListItems As New Dictionary(Of String, List(Of Models.ATDid))

        ''' <summary>
        ''' The actor and the limit are ignored, so every list that has an entry here comes back
        ''' with an empty name, whereas FishyFlip returns the lists the actor owns as the server
        ''' holds them.
        ''' </summary>
        Public Function GetListsAsync(actor As Models.ATDid, Optional limit As Integer = 50,
                                      Optional ct As CancellationToken = Nothing) As Task(Of Models.Result(Of Lexicon.App.Bsky.Graph.GetListsOutput))
            Dim output As New Lexicon.App.Bsky.Graph.GetListsOutput
            For Each key In ListItems.Keys
                output.Lists.Add(New Lexicon.App.Bsky.Graph.ListView With {.Uri = New Models.ATUri(key)})
            Next
            Return Task.FromResult(New Models.Result(Of Lexicon.App.Bsky.Graph.GetListsOutput)(output))
        End Function

        Public Function GetListAsync(list As Models.ATUri, Optional limit As Integer = 50,
                                     Optional ct As CancellationToken = Nothing) As Task(Of Models.Result(Of Lexicon.App.Bsky.Graph.GetListOutput))
            Dim output As New Lexicon.App.Bsky.Graph.GetListOutput
            Dim members As List(Of Models.ATDid) = Nothing
            If ListItems.TryGetValue(list.ToString, members) Then
                For Each did In members
                    Dim handle = did.Handler.Replace("did:plc:", "")
                    output.Items.Add(New Lexicon.App.Bsky.Graph.ListItemView With {.Subject = New Lexicon.App.Bsky.Graph.ProfileView With {.Did = did, .Handle = New Models.ATHandle(handle)}})
                Next
            End If
            Return Task.FromResult(New Models.Result(Of Lexicon.App.Bsky.Graph.GetListOutput)(output))
        End Function

        Public Function CreateListitemAsync(subject As Models.ATDid, list As Models.ATUri,
                                           Optional ct As CancellationToken = Nothing) As Task(Of Models.Result(Of Lexicon.Com.Atproto.Repo.CreateRecordOutput))
            SyncLock ListItems
                If Not ListItems.ContainsKey(list.ToString) Then ListItems(list.ToString) = New List(Of Models.ATDid)
                ListItems(list.ToString).Add(subject)
            End SyncLock
            Return Task.FromResult(New Models.Result(Of Lexicon.Com.Atproto.Repo.CreateRecordOutput)(New Lexicon.Com.Atproto.Repo.CreateRecordOutput With {.Uri = list}))
        End Function
    End Class

    Public Class IdentityClient
        ''' <summary>
        ''' No server resolves the handle: the DID is built from the handle's text, so any handle
        ''' resolves here, where FishyFlip returns an error result for a handle the server cannot
        ''' resolve.
        ''' </summary>
        Public Function ResolveHandleAsync(handle As Models.ATHandle,
                                           Optional ct As CancellationToken = Nothing) As Task(Of Models.Result(Of Lexicon.Com.Atproto.Identity.ResolveHandleOutput))
            Dim output As New Lexicon.Com.Atproto.Identity.ResolveHandleOutput With {.Did = New Models.ATDid($"did:plc:{handle}")}
            Return Task.FromResult(New Models.Result(Of Lexicon.Com.Atproto.Identity.ResolveHandleOutput)(output))
        End Function
    End Class

End Namespace
