Imports GaldeLio.MyriadDatabaseCore6.OCP.SocialMedia

Namespace OCP

    ' The parts of the station's social posting that DoSocialPostAsync (OCPStation.ShowInfoResetAndSocialPost.vb) and the
    ' posting closures (OCPStation.SocialPostState.vb, OCPStation.TypesAndState.vb) call but the repo does not hold.

    Partial Public Class OCPStation

        Public Enum OCPSocialTypeEnum
            Facebook
            Bluesky
            AppNotification
        End Enum

        ''' <summary>Posts the text to one network through its posting closure; True when it went out.</summary>
        Private Shared Async Function SocialPostAsync(socialType As OCPSocialTypeEnum, station As OCPStation, body As String) As Task(Of Boolean)
            Select Case socialType
                Case OCPSocialTypeEnum.Facebook
                    Await New SocialPostState With {.Station = station, .Message = body, .FacebookActive = True}.PostToFacebook()
                    Return station.IsFacebookPostingOk
                Case OCPSocialTypeEnum.Bluesky
                    Await New SocialPostState With {.Station = station, .Message = body, .BlueskyActive = True}.PostToBluesky()
                    Return station.IsBlueskyPostingOk
                Case Else
                    Dim closure As New AppNotificationClosure With {.Station = station, .NotificationText = body, .SendSucceeded = True}
                    Await closure.SendAppNotificationAsync()
                    Return station.IsAppNotificationOk AndAlso closure.SendSucceeded
            End Select
        End Function

        ''' <summary>The page filter PostToFacebook uses: the page the station's settings name.</summary>
        Friend Function IsStationFacebookPage(page As FacebookPageDescriptor) As Boolean
            Return page IsNot Nothing AndAlso Settings?.FacebookPage IsNot Nothing AndAlso page.PageId = Settings.FacebookPage.PageId
        End Function

        Partial Friend NotInheritable Class AppNotificationClosure
            Public Station As OCPStation
            Public NotificationText As String
            Public SendSucceeded As Boolean
        End Class

    End Class

End Namespace
