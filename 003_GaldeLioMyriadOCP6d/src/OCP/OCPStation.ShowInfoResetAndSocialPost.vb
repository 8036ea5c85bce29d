' Part of a station class that handles show information, resets and social posting.
' SetShowInfoAsync strips chevron text from the incoming info when settings ask for it. It reloads
' presenter contacts only when the presenter id list changed, then sends the info to every started
' output at once. It may also raise a shared force-update counter and refreshes the presenter
' entry in Items. ResetAsync shuts outputs down, clears item, social and controller state, and
' passes Nothing through SetShowInfoAsync before starting outputs again. DoSocialPostAsync expands
' tags in a body and posts it to each platform named in the reference, then records the results.
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Helper
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadOCP6d.Formats
Imports GaldeLio.MyriadOCP6d.Outputs
Imports GaldeLio.MyriadOCP6d.OutputStrategy
Imports GaldeLio.MyriadOCP6d.SocialPosting
Imports GaldeLio.MyriadPlayoutCore6
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows

Namespace OCP

Partial Public Class OCPStation
    Implements INotifyPropertyChanged

    Public Async Function SetShowInfoAsync(info As GaldeLio.MyriadCore6.NowPlaying.ShowInformation) As Task

        ' The previous info is captured before ShowInfo is replaced, so the title and presenter
        ' checks below compare old against new.
        Dim currentInfo As GaldeLio.MyriadCore6.NowPlaying.ShowInformation = ShowInfo
        If Settings.RemoveShowPresenterChevrons AndAlso info IsNot Nothing Then
            info.Reference = MediaEngineCoreMethods.RemoveTextInChevrons(info.Reference)
            info.ShowName = MediaEngineCoreMethods.RemoveTextInChevrons(info.ShowName)
            info.ShowTitle = MediaEngineCoreMethods.RemoveTextInChevrons(info.ShowTitle)
            info.ShowPresenters = info.ShowPresenters
            info.UserLoginName = MediaEngineCoreMethods.RemoveTextInChevrons(info.UserLoginName)
            info.UserFullName = MediaEngineCoreMethods.RemoveTextInChevrons(info.UserFullName)
        End If

        Dim presentersUpdate As Boolean
        ' Presenter contacts are reloaded unless both lists are non-empty and equal in order. With
        ' current [3,7], new [3,7] skips the reload, but new [7,3] reloads. An empty new list
        ' always reloads and yields an empty presenter list.
        If info?.ShowPresenters IsNot Nothing Then

            presentersUpdate = True
            Dim currentpresenters As List(Of Integer) = currentInfo?.ShowPresenters
            If currentpresenters IsNot Nothing AndAlso currentpresenters.Count > 0 Then
                If info?.ShowPresenters IsNot Nothing AndAlso info.ShowPresenters.Count > 0 Then
                    If currentpresenters.SequenceEqual(info.ShowPresenters) Then
                        presentersUpdate = False
                    End If
                End If
            End If

            If presentersUpdate Then
                Dim plist As New List(Of Directory6.Contact)
                For Each p In info.ShowPresenters
                    ' Contacts are read one id at a time; an id with no contact is simply left out
                    ' of the list.
                    Dim contact = Await My.Application.DirectoryDatabase.ReadContactAsync(p, True)
                    If contact IsNot Nothing Then
                        contact.PermissionsCollection = Nothing ' free up memory
                        contact.DirectoryPermissions = Nothing ' free up memory
                        plist.Add(contact)
                    End If
                Next

                Me.ShowPresenters = plist
            End If
        Else
            ' A Nothing info or presenter list clears the presenters but leaves presentersUpdate
            ' False.
            Me.ShowPresenters = New List(Of Directory6.Contact)
        End If

        Me.ShowInfo = info

        ' Grouping by output type does not filter anything, because every started output in every
        ' group gets its own task.
        Dim groups = From s In Outputs
                     Group s By sType = s.OutputType Into Group
                     Select outputs = Group, outputType = sType

        Dim outputList As New List(Of Task)

        For Each group In groups

            For Each output In group.outputs _
                              .Where(Function(o) o.IsStarted)
                outputList.Add(output.SetShowInfoAsync(info))
            Next

        Next

        ' If any output task faults, WhenAll rethrows and the force-update and Items steps below
        ' are skipped.
        Await Task.WhenAll(outputList.ToArray())

        ' set force update if title has changed

        If Settings.UpdateOnShowTitleChange Then
            ' VB string equality treats Nothing as an empty string, so a change from Nothing to ""
            ' does not count as a title change.
            If Not currentInfo?.ShowName = info?.ShowName _
               OrElse Not currentInfo?.ShowTitle = info?.ShowTitle Then
                ' An atomic increment of the shared counter keeps concurrent callers from losing
                ' each other's requests.
                Interlocked.Increment(_ForceUpdateNeeded)
            End If
        End If

        If Settings.UpdateOnPresenterChange Then
            If presentersUpdate _
               OrElse Not currentInfo?.UserFullName = info?.UserFullName _
               OrElse Not currentInfo?.UserLoginName = info?.UserLoginName _
                Then
                Interlocked.Increment(_ForceUpdateNeeded)
            End If
        End If

        ' Only the first Presenter item is updated; one is created and appended if none exists.
        Dim di = Items.Where(Function(r) r.ItemType = RecentOcpItem.ItemTypeEnum.Presenter).FirstOrDefault()
        If di Is Nothing Then
            di = New RecentOcpItem
            Me.Items.Add(di)
        End If
        ' The text has the form "FullName (login)", and the bracketed part is dropped when the
        ' login is blank.
        di.Information = ShowInfo?.UserFullName & If(String.IsNullOrWhiteSpace(ShowInfo?.UserLoginName), "", " (" & ShowInfo?.UserLoginName & ")")

    End Function


    Public Async Function ResetAsync() As Task
        ' shutdown all outputs
        TravelClearFlag()
        ' Outputs are shut down before any state is cleared and restarted only after the show info
        ' has been reset.
        For Each co In Outputs
            co.ShutdownOutput()
        Next

        CurrentItem = Nothing
        ResetNextItems()
        ResetPreviousItems()
        LastFacebookPost = Nothing
        FacebookStatus = ""
        LastBlueskyPost = Nothing
        BlueskyStatus = ""
        LastAppNotificationMessage = Nothing
        AppNotificationStatus = ""
        LastSocialReference = Nothing
        ' Posting flags go back to True, so status reads as healthy until the next post attempt.
        IsFacebookPostingOk = True
        IsBlueskyPostingOk = True
        IsAppNotificationOk = True
        Controller = Nothing
        ControllerConnectionId = Nothing
        UpdateItems()
        ' Passing Nothing empties the presenters, sets ShowInfo to Nothing and rewrites the
        ' presenter item's text.
        Await SetShowInfoAsync(Nothing)

        For Each co In Outputs
            co.StartupOutput()
        Next

    End Function

    ''' <summary>
    ''' Returns False without posting when the reference is blank, the station is disabled, or the
    ''' processed body is empty.
    ''' </summary>
    Public Async Function DoSocialPostAsync(reference As String, body As String, silent As Boolean) As Task(Of Boolean)

        If String.IsNullOrWhiteSpace(reference) Then
            Return False
        End If

        If Me.Settings.IsEnabled = False Then
            Return False
        End If

        Dim messageList As New List(Of String)
        ' Tags are expanded against this station with no encoding; the collected messages are not
        ' used afterwards.
        body = OcpTagDecoder.OcpProcessString(body, Me, "", messageList, MyriadCore6.Ocp.OcpStringEncodingEnum.None)

        body = Me.GetSocialMediaText(body)

        If String.IsNullOrWhiteSpace(body) Then
#If DEBUG Then
            Debug.WriteLine("Social post ignored - no body")
#End If
            Return False
        End If

        Dim isFacebookPostSet As Boolean = True
        Dim isBlueskyPostSet As Boolean = True
        Dim isAppNotificationSet As Boolean = True

        Dim isFacebookMatch As Boolean
        Dim isBlueskyMatch As Boolean
        Dim isAppNotificationMatch As Boolean

        Dim tList As New List(Of Task)
        Dim propertyList As New Dictionary(Of String, String)

        ' InStr with text comparison is a case-insensitive substring test, so a reference of
        ' "FaceBlue" targets both Facebook and Bluesky.
        If InStr(1, reference, "face", CompareMethod.Text) <> 0 Then
            isFacebookMatch = True
            ' A body equal to the stored last post is not sent, but it still counts as matched and
            ' leaves the local flag True.
            If Not String.Equals(body, Me.LastFacebookPost, StringComparison.CurrentCulture) Then
                ' Each post runs on the thread pool and writes both the station property and a
                ' captured local; the locals are read only after WhenAll.
                tList.Add(Task.Run(Async Function()
                                       Me.IsFacebookPostingOk = Await SocialPostAsync(OCPSocialTypeEnum.Facebook, Me, body)
                                       isFacebookPostSet = Me.IsFacebookPostingOk
                                   End Function))
            End If
        End If

        If InStr(1, reference, "blue", CompareMethod.Text) <> 0 Then
            isBlueskyMatch = True
            If Not String.Equals(body, Me.LastBlueskyPost, StringComparison.CurrentCulture) Then
                tList.Add(Task.Run(Async Function()
                                       Me.IsBlueskyPostingOk = Await SocialPostAsync(OCPSocialTypeEnum.Bluesky, Me, body)
                                       isBlueskyPostSet = Me.IsBlueskyPostingOk
                                   End Function))
            End If

        End If

        If InStr(1, reference, "app", CompareMethod.Text) <> 0 Then
            isAppNotificationMatch = True
            If Not String.IsNullOrWhiteSpace(body) AndAlso
                Not String.Equals(body, Me.LastAppNotificationMessage, StringComparison.CurrentCulture) Then
                tList.Add(Task.Run(Async Function()
                                       Me.IsAppNotificationOk = Await SocialPostAsync(OCPSocialTypeEnum.AppNotification, Me, body)
                                       isAppNotificationSet = Me.IsAppNotificationOk
                                   End Function))
            End If
        End If

        If tList.Any Then
            Await Task.WhenAll(tList)
        End If

        ' The reference is recorded even when every matched post was skipped as a duplicate.
        Me.LastSocialReference = reference
        If isFacebookMatch Then
            propertyList.Add("facebookResult", Me.IsFacebookPostingOk.ToString())
        End If
        If isBlueskyMatch Then
            propertyList.Add("blueskyResult", Me.IsBlueskyPostingOk.ToString())
        End If
        If isAppNotificationMatch Then
            propertyList.Add("appNotificationResult", Me.IsAppNotificationOk.ToString())
        End If
        ' Only matched platforms add a result property, so a reference matching none sends an
        ' empty dictionary.
        _ObjectWatcher.TrackEvent("socialPost", propertyList, Nothing)

        ' True when no platform matched or every attempted post succeeded.
        Return isFacebookPostSet AndAlso isAppNotificationSet AndAlso isBlueskyPostSet

    End Function

End Class
End Namespace
