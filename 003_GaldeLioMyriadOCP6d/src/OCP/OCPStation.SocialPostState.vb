' Posts one outbound message to Facebook or Bluesky for a station and records each outcome on that
' station's status properties, its log and its recent-items list. SocialPostState holds the
' message, per-network active flags and the owning station; each post method catches every
' failure, reports it and clears its own flag. The Facebook path renews the long-lived token when
' no renewal has run or the last one was over 40 days ago, and saves the renewed token and page to
' the stored station settings. SharedLambdas and OutputTypeFilter hold small predicates and
' selectors over outputs, recent items and log items.
Option Strict Off

Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports GaldeLio.Common6
Imports GaldeLio.MyriadOCP6d.My.Resources
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadDatabaseCore6.OCP.SocialMedia
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadOCP6d.Formats
Imports GaldeLio.MyriadOCP6d.Outputs
Imports GaldeLio.MyriadOCP6d.SocialMedia
Imports Newtonsoft.Json
Imports GaldeLio.MyriadPlayoutCore6

Namespace OCP
Partial Public Class OCPStation
    Implements INotifyPropertyChanged

    Partial Friend NotInheritable Class SharedLambdas
        Public Shared ArtistHasIdFilter As Func(Of ArtistInfo, Boolean)
        Public Shared ArtistIdSelector As Func(Of ArtistInfo, Integer)

        ''' <summary>
        ''' Group and sType are resolved at run time through late binding, which Option Strict Off
        ''' permits; an object without them throws when this runs.
        ''' </summary>
        Friend Function ToOutputGroup(group As Object) As Object
            Return New With {.outputs = group.Group, .outputType = group.sType}
        End Function

        Friend Function IsOutputStarted(o As OcpOutputBase) As Boolean
            Return o.IsStarted
        End Function

        Friend Function IsPresenterItem(r As RecentOcpItem) As Boolean
            Return r.ItemType = RecentOcpItem.ItemTypeEnum.Presenter
        End Function

        ''' <summary>
        ''' The comparison is case-sensitive, so "Facebook" here and "bluesky" below must match
        ''' exactly the Item strings that the post methods create.
        ''' </summary>
        Friend Function IsFacebookItem(r As RecentOcpItem) As Boolean
            Return r.ItemType = RecentOcpItem.ItemTypeEnum.Social AndAlso r.Item = "Facebook"
        End Function

        Friend Function IsBlueskyItem(r As RecentOcpItem) As Boolean
            Return r.ItemType = RecentOcpItem.ItemTypeEnum.Social AndAlso r.Item = "bluesky"
        End Function

        Friend Function IsAppItem(r As RecentOcpItem) As Boolean
            Return r.ItemType = RecentOcpItem.ItemTypeEnum.Social AndAlso r.Item = "app"
        End Function

        ''' <summary>
        ''' A log item with an attached media item but an id of 0 or less is excluded.
        ''' </summary>
        Friend Function HasMediaItem(i As KeyValuePair(Of Integer, OcpLogItem)) As Boolean
            Return i.Value.MediaItem IsNot Nothing AndAlso i.Value.MediaId > 0
        End Function

        Friend Function GetLogItem(i As KeyValuePair(Of Integer, OcpLogItem)) As OcpLogItem
            Return i.Value
        End Function

        ''' <summary>
        ''' Requires MediaItem to be set, as HasMediaItem checks; artist ids 5, 0, 5, 7 give [5, 7].
        ''' </summary>
        Friend Function GetArtistIds(i As OcpLogItem) As List(Of Integer)
            Return i.MediaItem.Artists.Where(Function(a) a.ArtistId > 0).Select(Function(a) a.ArtistId).Distinct().ToList()
        End Function

        Friend Function ToEnumerable(list As List(Of Integer)) As IEnumerable(Of Integer)
            Return list
        End Function

        Friend Function IsMatchingExternalInfo(externalInfo As ArtistExternalInfo) As Boolean
            Return externalInfo.ExternalInfoType = ArtistExternalInfo.ExternalInfoTypesEnum.TwitterAcct
        End Function
    End Class

    ''' <summary>
    ''' Keeps the target type in a field so that IsMatch can be passed as a one-argument predicate.
    ''' </summary>
    Friend NotInheritable Class OutputTypeFilter
        Public TargetOutputType As OutputTypeEnum

        Friend Function IsMatch(o As OcpOutputBase) As Boolean
            Return o.OutputType = TargetOutputType
        End Function
    End Class

#Region "Outbound social"

    Partial Friend NotInheritable Class SocialPostState
        ''' <summary>
        ''' The same text is sent to every network.
        ''' </summary>
        Public Message As String
        ''' <summary>
        ''' A failed post sets its network's flag to False; AppActive is not changed here.
        ''' </summary>
        Public FacebookActive As Boolean
        Public BlueskyActive As Boolean
        Public AppActive As Boolean
        ''' <summary>
        ''' Must be set before either post method runs, because both read settings and write status
        ''' through it.
        ''' </summary>
        Public Station As OCPStation

        Friend Async Function PostToFacebook() As Task
            Try
                Dim fb As New FacebookPoster
                fb.ConsumerKey = "YOUR_FACEBOOK_APP_ID"
                fb.ConsumerSecret = "YOUR_FACEBOOK_APP_SECRET"
                fb.UserAccessToken = Me.Station.Settings.FacebookAuthToken
                fb.Initialise(Nothing)

                ' The refresh time is held only on the station object, so a new station instance
                ' with no recorded refresh time renews at its first post; a refresh 41 days ago
                ' renews, one 39 days ago does not.
                If Me.Station._LastFacebookTokenRefreshUtc Is Nothing OrElse Me.Station._LastFacebookTokenRefreshUtc.Value + TimeSpan.FromDays(40) < DateTime.UtcNow Then

                    'Refresh the long-lived token after 40 days.
                    fb.GetLongLivedToken(Me.Station.Settings.FacebookAuthToken)
                    ' Fills UserPages, which the page search on the next lines reads.
                    fb.AcquirePages()

                    'Find and set the facebook page on the station settings.
                    Dim page = fb.UserPages.Where(AddressOf Me.Station.IsStationFacebookPage).FirstOrDefault
                    ' When no page matches, nothing is saved, but the refresh time is still
                    ' recorded, so the next renewal waits another 40 days.
                    If page IsNot Nothing Then
                        ' Loads the stored settings, sets the new token and page on them, and then
                        ' makes them both the in-memory settings and the saved copy.
                        Dim stationSettings = Await Me.Station._MyriadDatabase.OcpStorage.ReadStationSettingsAsync(Me.Station._StationInfo.StationId)
                        stationSettings.FacebookAuthToken = fb.UserAccessToken
                        stationSettings.FacebookPage = page
                        Me.Station.Settings = stationSettings
                        Await Me.Station._MyriadDatabase.OcpStorage.WriteStationSettingsAsync(Me.Station._StationInfo.StationId, stationSettings, True)
                    End If

                    Me.Station._LastFacebookTokenRefreshUtc = DateTime.UtcNow
                End If

                ' A missing FacebookPage raises an exception here, which is reported as a failed
                ' post.
                fb.Post(Me.Message, "", Me.Station.Settings.FacebookPage.PageId)
                Me.Station.AddToLog("Facebook: " & Me.Message, True)

                'Update the status
                Me.Station.LastFacebookPost = Me.Message
                ' The status combines the local time, the page and the message.
                Me.Station.FacebookStatus = $"({DateAndTime.Now}) {Me.Station.Settings.FacebookPage} {Me.Message}"
                Me.Station.IsFacebookPostingOk = True
            Catch ex As Exception
                Me.Station.FacebookStatus = String.Format(OCPResources.FailedToSendToFacebookValueText, ex.Message)
                Me.Station.IsFacebookPostingOk = False
                'this is displayed more prominently
                Me.Station.AddToLog(String.Format(OCPResources.FailedToSendToFacebookValueText, ex.Message), True)

                Me.FacebookActive = False
            End Try

            ' This runs after both success and failure; after a failure, Information keeps the
            ' last successful post.
            Dim i = Me.Station.Items.Where(Function(r) r.ItemType = RecentOcpItem.ItemTypeEnum.Social AndAlso r.Item = "Facebook").FirstOrDefault
            If i Is Nothing Then
                i = New RecentOcpItem With {.ItemType = RecentOcpItem.ItemTypeEnum.Social, .Item = "Facebook"}
                Me.Station.Items.Add(i)
            End If
            i.Information = Me.Station.LastFacebookPost
        End Function

        Friend Async Function PostToBluesky() As Task
            Try
                ' The password is decrypted first so that a blank decrypted value is also caught
                ' by the credential check.
                Dim password = OcpShared.DecryptPassword(Me.Station.Settings.BlueskyPassword)

                If String.IsNullOrWhiteSpace(Me.Station.Settings.BlueskyIdentity) OrElse String.IsNullOrWhiteSpace(password) Then
                    Throw New Security.Authentication.InvalidCredentialException("No credentials entered for bluesky")
                End If

                Dim b As New BlueskyPoster(Me.Station.Settings.BlueskyIdentity, password, Me.Station.Settings.BlueskyViaUrl)

                ' A failed result is turned into an exception so that the catch block reports it
                ' like any other error.
                Dim result = Await b.AuthenticateAsync(Nothing)
                If Not CommonMethods.IsSuccess(result) Then
                    Throw New System.Security.Authentication.InvalidCredentialException(result.FailOrExceptionMessage())
                End If
                Dim posted = Await b.PostAsync(Me.Message, Nothing)
                ' A post the server refused gets the same failed status and log as any other failure.
                If Not CommonMethods.IsSuccess(posted) Then Throw New InvalidOperationException(posted.FailOrExceptionMessage())
                Me.Station.AddToLog("bluesky: " & Me.Message, True)

                'Update the status
                Me.Station.LastBlueskyPost = Me.Message
                ' The handle comes from the session that authentication created.
                Me.Station.BlueskyStatus = $"({DateAndTime.Now}) {b.Session.Handle} {Me.Message}"
                Me.Station.IsBlueskyPostingOk = True
            Catch ex As Exception
                Me.Station.BlueskyStatus = String.Format(OCPResources.FailedToSendToBlueskyValueText, ex.Message)
                Me.Station.IsBlueskyPostingOk = False
                'this is displayed more prominently
                Me.Station.AddToLog(String.Format(OCPResources.FailedToSendToBlueskyValueText, ex.Message), True)

                Me.BlueskyActive = False
            End Try

            ' The lower-case "bluesky" matches IsBlueskyItem, so an existing entry is updated
            ' rather than a duplicate being added.
            Dim i = Me.Station.Items.Where(Function(r) r.ItemType = RecentOcpItem.ItemTypeEnum.Social AndAlso r.Item = "bluesky").FirstOrDefault
            If i Is Nothing Then
                i = New RecentOcpItem With {.ItemType = RecentOcpItem.ItemTypeEnum.Social, .Item = "bluesky"}
                Me.Station.Items.Add(i)
            End If
            i.Information = Me.Station.LastBlueskyPost
        End Function

    End Class

#End Region

End Class
End Namespace
