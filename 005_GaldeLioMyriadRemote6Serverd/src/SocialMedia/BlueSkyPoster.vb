' Posts messages to Bluesky through the FishyFlip AT Protocol client, and reads and edits the
' signed-in account's lists. AuthenticateAsync has to run first. It builds the protocol client,
' against a given instance URL if one was supplied, and signs in with the stored identity and
' password. On success it stores the client and session in public fields, which the other calls
' check and use. PostAsync trims and caps the text, then uses ProcessMessageForFacets to mark
' hashtags and links by UTF-8 byte range before creating the post. Each call reports its outcome
' as a result object carrying a fail message, and catches and wraps exceptions instead of letting
' them escape.
Imports System.Text.RegularExpressions
Imports GaldeLio.Common6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports FishyFlip
Imports FishyFlip.Lexicon

Namespace SocialMedia
Public Class BlueskyPoster
    Private ReadOnly _Identity As String
    Private ReadOnly _Password As String
    Private ReadOnly _ViaUrl As String

    ''' <summary>
    ''' AuthenticateAsync sets this and Session together, and only on a successful sign-in. The
    ''' other methods test Session for Nothing as their "not authenticated" check before using this
    ''' client.
    ''' </summary>
    Public AtProtocol As ATProtocol
    Public Session As Models.Session

    ''' <summary>
    ''' Passed to both builder paths, so the client is built without automatic session renewal.
    ''' </summary>
    Const AUTORENEW As Boolean = False
    ''' <summary>
    ''' PostAsync compares this against String.Length, so it counts UTF-16 code units, not bytes or
    ''' visible characters.
    ''' </summary>
    Const MAX_POST_LENGTH As Integer = 300

    Sub New(identity As String, password As String, viaUrl As String)
        _Identity = identity
        _Password = password
        _ViaUrl = viaUrl
    End Sub

    ''' <summary>
    ''' Always replaces tags with a new list. Facets hold hashtags first, then links, and each range
    ''' is a start and an end UTF-8 byte offset into message, the end one past the last byte.
    ''' </summary>
    Public Shared Function ProcessMessageForFacets(message As String, ByRef tags As List(Of String)) As List(Of Lexicon.App.Bsky.Richtext.Facet)
        Dim lstFacets As New List(Of Lexicon.App.Bsky.Richtext.Facet)
        tags = New List(Of String)

        ' Regex for hashtags
        Dim tagRegex As New Regex("(^|\s)(#[\w-]+)", RegexOptions.Compiled)

        For Each tagMatch As Match In tagRegex.Matches(message)
            Dim tagGroup As Group = tagMatch.Groups(2)
            Dim tag As String = tagGroup.Value
            tags.Add(tag)
            ' Facets index UTF-8 bytes, so the start is the byte count of the text before the tag.
            ' For "é #x" the prefix "é " is 2 characters but 3 bytes, so the start is 3 and the
            ' end is 3 + 2 = 5.
            Dim byteStart As Integer = System.Text.Encoding.UTF8.GetByteCount(message.Substring(0, tagGroup.Index))
            ' The hashtag facet gets the tag without its leading '#'. For "Hi #rock" the range is
            ' 3 to 8 and the tag value is "rock".
            Dim facet As Lexicon.App.Bsky.Richtext.Facet = Lexicon.App.Bsky.Richtext.Facet.CreateFacetHashtag(byteStart, byteStart + System.Text.Encoding.UTF8.GetByteCount(tag), tag.Substring(1))
            lstFacets.Add(facet)
        Next


        ' Regex for URLs
        Dim urlRegex As New Regex("https?://[^\s]+", RegexOptions.Compiled)

        For Each urlMatch As Match In urlRegex.Matches(message)
            Dim url As String = urlMatch.Value
            Dim byteStart As Integer = System.Text.Encoding.UTF8.GetByteCount(message.Substring(0, urlMatch.Index))
            Dim facet As Lexicon.App.Bsky.Richtext.Facet = Lexicon.App.Bsky.Richtext.Facet.CreateFacetLink(byteStart, byteStart + System.Text.Encoding.UTF8.GetByteCount(url), url)
            lstFacets.Add(facet)
        Next

        Return lstFacets
    End Function

    Public Async Function AuthenticateAsync(Optional ct As Threading.CancellationToken = Nothing) As Task(Of BooleanResult)
        Debug.EnterMethod()

        Try
            Dim protocol As ATProtocol
            ' VB compares Nothing as equal to "", so both Nothing and an empty string fall through
            ' to the builder's default instance. A malformed URL makes New Uri throw, and the
            ' catch below turns that into a failed result.
            If _ViaUrl > "" Then
                protocol = (New ATProtocolBuilder).WithInstanceUrl(New Uri(_ViaUrl)).EnableAutoRenewSession(AUTORENEW).Build()
            Else
                protocol = (New ATProtocolBuilder).EnableAutoRenewSession(AUTORENEW).Build()
            End If


            ' The result is a union: T0 holds the session and any other case is an error. A
            ' Nothing result and an error case are reported with different resource messages.
            Dim sessionResult = Await protocol.AuthenticateWithPasswordResultAsync(_Identity, _Password, Nothing, ct)
            If sessionResult Is Nothing Then
                Debug.Append("Auth failed")
                Return New BooleanResult(False) With {.FailMessage = PlayoutStringResources.FailedToAuthWithBlueskyCheckCredentialsAndTryAgainText}
            ElseIf Not sessionResult.IsT0 Then
                Debug.Append("Auth failed")
                Return New BooleanResult(False) With {.FailMessage = GeneralResources.FailedToAuthenticateWithBlueskyCheckYourCredentialsTryAgainText}
            Else
                Debug.Append("Authenticated:")
                Debug.Append($"Session Did: {sessionResult.AsT0.Did}, Email: {sessionResult.AsT0.Email},Handle: {sessionResult.AsT0.Handle}")
                Me.AtProtocol = protocol
                Me.Session = sessionResult.AsT0
                Return New BooleanResult(True)
            End If
        Catch ex As Exception
            ' Any exception, including cancellation through ct, is logged by ReportError and
            ' returned as a failure carrying the exception.
            Return New BooleanResult(Debug.ReportError("connecting to Bluesky", ex), ex)
        Finally
            Debug.ExitMethod()
        End Try
    End Function


    Public Async Function PostAsync(message As String, ct As Threading.CancellationToken) As Task(Of BooleanResult)
        Debug.EnterMethod()

        If Session Is Nothing Then
            Debug.Append(GeneralResources.NotAuthenticatedText)
            Return New BooleanResult(False) With {.FailMessage = GeneralResources.NotAuthenticatedText}
        End If

        If String.IsNullOrWhiteSpace(message) Then
            Debug.Append("Message is empty")
            Return New BooleanResult(False) With {.FailMessage = PlayoutStringResources.CannotSendAnEmptyMessageErrorText}
        End If
        ' Trimming happens after the blank check, so the length cap below applies to the text that
        ' is actually sent.
        message = message.Trim()

        ' Cap the message at 300 characters
        If message.Length > MAX_POST_LENGTH Then
            ' Keeps 297 characters and appends "..." to land exactly on the limit. A 320-character
            ' message becomes 297 characters plus the ellipsis, 300 in total.
            message = message.Substring(0, MAX_POST_LENGTH - 3) & "..."
        End If


        Try
            Dim facets As List(Of Lexicon.App.Bsky.Richtext.Facet) = Nothing
            Dim tags As List(Of String) = Nothing
            ' Facets are built from the final capped text, so their byte offsets match the post as
            ' sent.
            facets = BlueskyPoster.ProcessMessageForFacets(message, tags)

            Dim createPostResult = Await AtProtocol.Feed.CreatePostAsync(message, facets)
            ' A server error is logged and returned as the failure.
            Dim result As New BooleanResult(True)
            ' Switch runs exactly one branch before returning, so result stays True unless the
            ' error branch replaces it.
            createPostResult.Switch(
                Sub(success)
                    Dim str As String = $"Post: {success.Uri} {success.Cid}"
                    Debug.Append($"Bluesky Post SUCCESS '{str}'")
                    Console.WriteLine(str)
                End Sub,
                Sub([error])
                    Dim str As String = $"Error: {[error].StatusCode} {[error].Detail}"
                    Debug.Append($"Bluesky Post FAILED '{str}'")
                    Console.WriteLine(str)
                    result = New BooleanResult(False) With {.FailMessage = str}
                End Sub)
            Return result
        Catch ex As Exception
            Return New BooleanResult(Debug.ReportError("posting the message to Bluesky", ex), ex)
        Finally
            Debug.ExitMethod()
        End Try
    End Function

    Public Async Function GetListsAsync() As Task(Of ObjectResult(Of Lexicon.App.Bsky.Graph.GetListsOutput))
        Debug.EnterMethod()

        Dim lists As Models.Result(Of Lexicon.App.Bsky.Graph.GetListsOutput)

        If Session Is Nothing Then
            Debug.Append(GeneralResources.NotAuthenticatedText)
            Return New ObjectResult(Of Lexicon.App.Bsky.Graph.GetListsOutput) With {.FailMessage = GeneralResources.NotAuthenticatedText}
        End If

        Try
            ' Requests at most 50 lists for the session's own DID and returns just that single
            ' response.
            lists = Await AtProtocol.Graph.GetListsAsync(Session.Did, 50)
            ' The null-conditionals let a Nothing response or a missing error detail still produce
            ' a message, with an empty value filled into the format.
            If lists?.AsT0 Is Nothing Then
                Return New ObjectResult(Of Lexicon.App.Bsky.Graph.GetListsOutput) With {.FailMessage = String.Format(PlayoutStringResources.FailedToGetListsFromBlueskyValueErrorText, lists?.AsT1?.Detail?.Error)}
            End If

            Return New ObjectResult(Of Lexicon.App.Bsky.Graph.GetListsOutput)(lists.AsT0)
        Catch ex As Exception
            Return New ObjectResult(Of Lexicon.App.Bsky.Graph.GetListsOutput)(Debug.ReportError("posting the message to Bluesky", ex), ex)
        Finally
            Debug.ExitMethod()
        End Try
    End Function

    Public Async Function AddHandleToListAsync(listUri As Models.ATUri, handle As String, ct As Threading.CancellationToken) As Task(Of IntegerResult)
        Debug.EnterMethod()

        If Session Is Nothing Then
            Debug.Append(GeneralResources.NotAuthenticatedText)
            Return New IntegerResult() With {.FailMessage = GeneralResources.NotAuthenticatedText}
        End If

        If String.IsNullOrWhiteSpace(handle) Then
            Debug.Append("no handle supplied")
            Return New IntegerResult() With {.FailMessage = PlayoutStringResources.CannotAddAnEmptyHandleErrorText}
        End If

        Try
            ' Get the list contents to check if the account is already there
            Dim list As Models.Result(Of Lexicon.App.Bsky.Graph.GetListOutput) = Await AtProtocol.Graph.GetListAsync(listUri, 50)
            ' Handles are compared ignoring case. A match returns 0, meaning nothing was added,
            ' whereas a new entry returns 1.
            If list.AsT0.Items.Any(Function(view) view.Subject.Handle.Handle.Equals(handle, StringComparison.InvariantCultureIgnoreCase)) Then
                ' list already contains the entry
                Return New IntegerResult(0)
            End If

            ' List items reference accounts by DID, so the handle is resolved to a DID before the
            ' item is created.
            Dim u As Models.Result(Of Lexicon.Com.Atproto.Identity.ResolveHandleOutput) = Await AtProtocol.Identity.ResolveHandleAsync(New Models.ATHandle(handle))

            If u.IsT1 Then
                Debug.Append($"Failed to find artist {handle} '{u.AsT1}'")
                Return New IntegerResult() With {.FailMessage = String.Format(PlayoutStringResources.CouldnTFindTheValueOnBlueskyParenthesesText, handle, u.AsT1)}
            End If

            ' Creates the list item record linking the resolved DID to the list. The error case is
            ' reported with the handle and list URI.
            Dim vRecord = Await AtProtocol.Graph.CreateListitemAsync(u.AsT0.Did, listUri)
            If vRecord.IsT1 Then
                Return New IntegerResult() With {.FailMessage = String.Format(PlayoutStringResources.FailedToAddHandleValueToListErrorText, handle, listUri)}
            End If

            Return New IntegerResult(1)
        Catch ex As Exception
            Return New IntegerResult(Debug.ReportError(String.Format(PlayoutStringResources.AddingTheHandleValueToTheListErrorText, handle), ex), ex)
        Finally
            Debug.ExitMethod()
        End Try
    End Function

End Class
End Namespace
