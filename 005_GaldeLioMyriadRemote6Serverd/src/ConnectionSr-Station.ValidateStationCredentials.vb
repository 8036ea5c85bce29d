' Two SignalR hub calls let a remote client check a station's social-media credentials and list
' the Facebook pages a token can reach. Both look up the caller's connection from the hub context,
' record that a message arrived, and use the connection's own station when a negative station id
' is passed. Each failed guard returns a result object with a localised FailMessage instead of
' throwing. Any exception is caught and wrapped into the result, so the client gets a result
' rather than a hub error. Both Facebook paths can fall back to the token and page stored in the
' station's OCP settings when the client leaves them blank.
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core
Imports FishyFlip.Lexicon.App.Bsky.Graph
Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IVoiceTracksSr, ICredentialsSr, IDatabaseSr, IFavouritesSr, News.INewsSr, INewsSr6, IOcpSr, IPlayHistorySr, MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager, IReportsSr, IAnalysisSr, ISessionSr, IStationSr, MyriadTasks.ITasksSr, IConnectionSr, MyriadPlayoutCore6.Connections.RES.IDirectorySr, IImporterGroupsSr, MyriadPlayoutCore6.Connections.RES.ILogSr, MyriadPlayoutCore6.Connections.RES.IMediaSr, MyriadPlayoutCore6.Connections.RES.IScheduleSr, ISecuritySr

    ''' <summary>
    ''' Checks credentials of the type named in params. For Bluesky the returned object is the
    ''' subtype ValidateBlueskyCredentialsResult, which carries the account handle and lists, so a
    ''' client must check the runtime type to read those extras.
    ''' </summary>
    Public Async Function ValidateStationCredentials(stationId As Integer, params As IStationSr.WriteCredentialsParam) As Task(Of ValidateStationCredentialsResult) Implements IStationSr.ValidateStationCredentials
        Debug.EnterMethodAndLog(New DebugMethodDescriptor("", NameOf(ConnectionSr), NameOf(ValidateStationCredentials)))

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With connection
                .UpdateMessageReceivedDate()
                ' A negative id means the current station. For example, -1 from a client whose
                ' connection has StationId 4 becomes 4. If the connection has no station either,
                ' the id stays negative and the call fails below.
                If stationId < 0 Then stationId = .StationId
                If stationId < 0 Then
                    With Debug.AppendAndLog(MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText)
                        Return New ValidateStationCredentialsResult(False) With {.FailMessage = MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText}
                    End With
                End If
                If params Is Nothing Then
                    With Debug.AppendAndLog("Null params")
                        Return New ValidateStationCredentialsResult(False) With {.FailMessage = MyriadDatabaseCore6.My.Resources.DatabaseResources.NoParametersSuppliedText}
                    End With
                End If

                ' Only Bluesky and Facebook are handled; any other CredentialsType falls to Case
                ' Else.
                Select Case params.CredentialsType
                    Case CredentialsTypeEnum.Bluesky

                        If String.IsNullOrWhiteSpace(params.Username) OrElse String.IsNullOrWhiteSpace(params.Password) Then
                            With Debug.AppendAndLog("Missing username or password")
                                Return New ValidateStationCredentialsResult(False) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.MissingUsernameAndPasswordText}
                            End With
                        End If

                        ' The checks run in this order, so a missing username or password is
                        ' reported even on a station that lacks the OCP management feature or a
                        ' logged-in user.
                        If Not .CanRemoteManageOcp Then
                            Debug.AppendAndLog("Does not have CanRemoteManageOcp feature")
                            Return New ValidateStationCredentialsResult(False) With {.FailMessage = MyriadRemote6.Core.My.Resources.RESStringResources.StationNotEnabledForRemoteOCPManagementText}
                        End If

                        ' A login is needed: both a directory database and the user's directory
                        ' permissions must be present. The null-conditional treats a missing
                        ' MyriadUser as not logged in.
                        If .DirectoryDatabase Is Nothing OrElse .MyriadUser?.DirectoryPermissions Is Nothing Then
                            With Debug.AppendAndLog("Not logged in")
                                Return New ValidateStationCredentialsResult(False) With {.FailMessage = Localisation.My.Resources.GeneralResources.NotLoggedInText}
                            End With
                        End If

                        ' HostName is passed as given; this method does not give it a default.
                        Dim poster As New SocialMedia.BlueskyPoster(params.Username, params.Password, params.HostName)
                        Dim ar = Await poster.AuthenticateAsync()
                        If Common6.CommonMethods.IsSuccess(ar) Then
                            Dim ares = New ValidateBlueskyCredentialsResult(True)
                            ares.Handle = poster.Session.Handle.Handle
                            ' Fetching the lists is best-effort. If there is no result or no
                            ' Lists, BlueskyLists is not assigned and the call still reports
                            ' success.
                            Dim listL = Await poster.GetListsAsync
                            Dim lists = listL?.Result
                            If lists?.Lists IsNot Nothing Then
                                ' Keys are list URIs and values are list names. ToDictionary
                                ' throws on a repeated URI, which the Catch below turns into an
                                ' exception result for the whole call.
                                ares.BlueskyLists = lists.Lists.ToDictionary(Function(l) l.Uri.Href, Function(l) l.Name)
                            End If
                            With Debug.AppendAndLog($"Success '{ares.Handle}'")
                                Return ares
                            End With
                        Else
                            ' Built from the authentication result so its failure or exception
                            ' text reaches the client; BlueskyLists is cleared explicitly.
                            Dim failRes = New ValidateBlueskyCredentialsResult(ar) With {
                                .BlueskyLists = Nothing
                            }
                            With Debug.AppendAndLog($"Failed '{failRes.FailOrExceptionMessage}'")
                                Return failRes
                            End With
                        End If
                    Case CredentialsTypeEnum.Facebook
                        ' Facebook needs the remote administration feature, not the OCP management
                        ' feature used for Bluesky, and no login check is made on this path.
                        If Not .CanRemoteAdminister Then
                            Debug.AppendAndLog("Does not have CanRemoteAdminister feature")
                            Return New ValidateStationCredentialsResult(False) With {.FailMessage = MyriadRemote6.Core.My.Resources.RESStringResources.StationNotEnabledForRemoteAdministrationText}
                        End If

                        Dim token = params.Token
                        Dim pageId = params.FacebookPageId

                        ' Station settings are read only when a value is missing, and only the
                        ' missing value is filled. For example, if the token is supplied but the
                        ' page id is blank, the supplied token is kept and the page id comes from
                        ' FacebookPage?.PageId. If FacebookPage is Nothing, the page id stays
                        ' blank and the check below fails.
                        If String.IsNullOrWhiteSpace(token) OrElse String.IsNullOrWhiteSpace(pageId) Then
                            Dim stationSettings = Await .MyriadDatabase.OcpStorage.ReadStationSettingsAsync(stationId)
                            If stationSettings Is Nothing Then
                                With Debug.AppendAndLog("Token or Page Id not supplied, and failed to read Station Settings")
                                    Return New ValidateStationCredentialsResult(False) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.TokenOrPageIdNotSuppliedFailedToReadStationSettingsText}
                                End With
                            Else
                                If String.IsNullOrWhiteSpace(token) Then token = stationSettings.FacebookAuthToken

                                If String.IsNullOrWhiteSpace(pageId) Then pageId = stationSettings.FacebookPage?.PageId
                            End If
                        End If
                        If String.IsNullOrWhiteSpace(token) Then
                            With Debug.AppendAndLog("Missing token")
                                Return New ValidateStationCredentialsResult(False) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.MissingTokenText}
                            End With
                        End If
                        If String.IsNullOrWhiteSpace(pageId) Then
                            With Debug.AppendAndLog("Missing Facebook Page Id")
                                Return New ValidateStationCredentialsResult(False) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.MissingFacebookPageIdText}
                            End With
                        End If

                        Dim fbAuth As New MyriadDatabaseCore6.SocialMedia.FacebookAuth("YOUR_FACEBOOK_APP_ID", "YOUR_FACEBOOK_APP_SECRET")

                        ' CheckToken's Boolean becomes the whole result; a false outcome carries
                        ' no FailMessage here.
                        Dim valid = fbAuth.CheckToken(token, pageId)
                        Return New ValidateStationCredentialsResult(valid)
                    Case Else
                        With Debug.AppendAndLog("Invalid Credentials Type")
                            ' Unlike the other failures, this one uses the parameterless
                            ' constructor and sets only FailMessage.
                            Return New ValidateStationCredentialsResult() With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.InvalidCredentialsTypeText}
                        End With
                End Select

            End With
        Catch ex As Exception
            ' Any exception from the body, including those from the credential checks, is logged
            ' and returned inside the result instead of being raised to the SignalR caller.
            Debug.ReportError(Nothing, "couldn't find connection", ex)
            Return New ValidateStationCredentialsResult(ex)
        Finally
            ' Runs on every exit, including the early Returns inside With blocks, and pairs with
            ' EnterMethodAndLog at the start.
            Debug.ExitMethod()
        End Try
    End Function

    ''' <summary>
    ''' Maps page id to page name for the Facebook pages reachable with the token. It uses the
    ''' station's stored token when the caller passes none.
    ''' </summary>
    Public Async Function GetFacebookPages(stationId As Integer, token As String) As Task(Of Common6.ObjectResult(Of Dictionary(Of String, String))) Implements IStationSr.GetFacebookPages
        Debug.EnterMethodAndLog(New DebugMethodDescriptor("", NameOf(ConnectionSr), NameOf(GetFacebookPages)))

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With connection
                .UpdateMessageReceivedDate()
                If stationId < 0 Then stationId = .StationId

                If stationId < 0 Then
                    With Debug.AppendAndLog(MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText)
                        Return New Common6.ObjectResult(Of Dictionary(Of String, String)) With {.FailMessage = MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText}
                    End With
                End If

                ' The station is resolved before the feature check, so a missing station is
                ' reported first.
                If Not .CanRemoteAdminister Then
                    Debug.AppendAndLog("Does not have CanRemoteAdminister feature")
                    Return New Common6.ObjectResult(Of Dictionary(Of String, String))(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.StationNotEnabledForRemoteAdministrationText)
                End If

                ' The fallback ends one of three ways: settings cannot be read, settings hold no
                ' token, or the stored token replaces the blank one. A token the caller supplies
                ' is never swapped for the stored one.
                If String.IsNullOrWhiteSpace(token) Then

                    Dim stationSettings = Await .MyriadDatabase.OcpStorage.ReadStationSettingsAsync(stationId)
                    If stationSettings Is Nothing Then
                        With Debug.AppendAndLog("Token not supplied, and failed to read Station Settings")
                            Return New Common6.ObjectResult(Of Dictionary(Of String, String))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.TokenOrNotSuppliedFailedToReadStationSettingsText)
                        End With
                    Else
                        If String.IsNullOrWhiteSpace(stationSettings.FacebookAuthToken) Then
                            With Debug.AppendAndLog("Token not supplied, and none found in Station Settings")
                                Return New Common6.ObjectResult(Of Dictionary(Of String, String))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.TokenNotSuppliedNoneFoundInStationSettingsText)
                            End With
                        End If
                        token = stationSettings.FacebookAuthToken
                    End If
                End If
                If String.IsNullOrWhiteSpace(token) Then
                    With Debug.AppendAndLog("No Access Token")
                        Return New Common6.ObjectResult(Of Dictionary(Of String, String))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoAccessTokenProvidedText)
                    End With
                End If

                Dim fbAuth As New MyriadDatabaseCore6.SocialMedia.FacebookAuth("YOUR_FACEBOOK_APP_ID", "YOUR_FACEBOOK_APP_SECRET")
                Dim pageDescriptors = fbAuth.AcquirePages(token)
                Dim ob As New Common6.ObjectResult(Of Dictionary(Of String, String))
                ' A Nothing page list leaves Result as Nothing with no FailMessage, so a client
                ' can tell it apart from an empty dictionary.
                If pageDescriptors IsNot Nothing Then
                    ob.Result = New Dictionary(Of String, String)

                    For Each pageDescriptor In pageDescriptors
                        ' Add throws on a repeated PageId. The Catch below returns that exception
                        ' as the result, so the client never gets a partly filled dictionary.
                        ob.Result.Add(pageDescriptor.PageId, pageDescriptor.PageName)
                    Next
                End If
                Return ob
            End With
        Catch ex As Exception
            Debug.ReportError(Nothing, "couldn't find connection", ex)
            ' As in ValidateStationCredentials, the exception travels back inside the result
            ' rather than as a hub error.
            Return New Common6.ObjectResult(Of Dictionary(Of String, String))(ex)
        Finally
            Debug.ExitMethod()
        End Try
    End Function


End Class
