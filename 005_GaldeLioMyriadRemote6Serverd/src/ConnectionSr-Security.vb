Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.Debug
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6.Database
Imports GaldeLio.MyriadNewsDatabaseCore6.Sources
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadPlayoutCore6.News6.Connection
Imports GaldeLio.MyriadRemote6.Core
Imports MFASettingsResult = GaldeLio.MyriadRemote6.Core.ISecuritySr.MFASettingsResult
Imports GaldeLio.MyriadRemote6.Core.News
Imports Microsoft.AspNet.SignalR

Partial Class ConnectionSr : Inherits Hub(Of ICallbackSr)
    Implements ISecuritySr, INewsSr, INewsSr6

    Public Function DeleteSchedulingPreset(stationId As Integer, presetName As String) As BooleanResult Implements MyriadPlayoutCore6.Connections.RES.IScheduleSr.DeleteSchedulingPreset
        Try
            ' The connection is looked up by the hub's SignalR connection id, and its
            ' message-received date is updated before any permission check, so rejected calls also
            ' count as activity.
            Dim rc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            rc.UpdateMessageReceivedDate()
            If (Not rc.CanRemoteManageSchedule) Then
                Return New BooleanResult(False, Core.My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
            End If

            ' Each link in the user, permissions and log chain is tested so that the permission
            ' read on the next check cannot dereference Nothing; any missing link is reported as
            ' not logged in.
            If (rc.MyriadUser Is Nothing OrElse rc.MyriadUser.MyriadPermissions Is Nothing OrElse rc.MyriadUser.MyriadPermissions.Log Is Nothing) Then
                Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotLoggedInText)
            End If

            If Not rc.MyriadUser.MyriadPermissions.Log.CanMassEditLogRemotely Then
                ' Throughout this class, Reason is assigned just before each parameterless
                ' LogError() call.
                Reason = "Doesn't have CanMassEditLogRemotely permissions"
                LogError()
                Return New BooleanResult(False, PlayoutStringResources.DontHavePermissionsToEditTheLogRemotelyCannotSaveSchedulingPresetText)
            End If

            ' A negative id selects the connection's own station, so -1 becomes rc.StationId,
            ' while 0 and positive ids are passed through unchanged.
            If stationId < 0 Then stationId = rc.StationId
            ' The storage layer's BooleanResult is returned as is. Any exception thrown above,
            ' including one from the connection lookup, becomes a failed result that carries the
            ' exception.
            Return rc.MyriadDatabase.ScheduleStorage.DeleteSchedulingPreset(stationId, presetName)
        Catch ex As Exception
            LogError(ex, "couldn't find connection to delete the scheduling preset for")
            Return New BooleanResult(ex)
        End Try
    End Function

    Public Function GetMFASettings() As MFASettingsResult Implements ISecuritySr.GetMFASettings
        ' EnterMethod is paired with the ExitMethod in Finally, so the exit is recorded on the
        ' early not-logged-in return, the success return and the exception path alike.
        Methods.EnterMethod()
        Try
            Dim rc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With rc
                .UpdateMessageReceivedDate()
                Dim directoryDatabase As Directory6.DirectoryDatabase = .DirectoryDatabase
                ' The null-conditional makes a Nothing MyriadUser count as not logged in.
                ' DirectCast throws if MyriadUser is some other type, and that exception is turned
                ' into a failed result by the Catch below.
                If (directoryDatabase Is Nothing OrElse directoryDatabase.DirectorySettings Is Nothing OrElse DirectCast(.MyriadUser, Directory6.Contact)?.DirectoryPermissions Is Nothing) Then
                    Reason = "Not logged in"
                    LogError()
                    Return New MFASettingsResult(Localisation.My.Resources.GeneralResources.NotLoggedInText)
                End If
                With directoryDatabase
                    ' Every flag is copied from the directory settings checked above. The OTP
                    ' label is built from the contact's login name, so each user gets their own
                    ' label, while the issuer is the same for all users.
                    Return New MFASettingsResult() With {
                      .OTPIssuer = directoryDatabase.GetOTPIssuer,
                      .OTPLabel = directoryDatabase.GetOTPLabel(DirectCast(rc.MyriadUser, Directory6.Contact).LoginName),
                      .IsMFAEnabled = directoryDatabase.DirectorySettings.IsMFAEnabled,
                      .IsMFAEnabledLocalAuth = directoryDatabase.DirectorySettings.IsMFAEnabledLocalAuth,
                      .IsMFAEnabledRemoteAuth = directoryDatabase.DirectorySettings.IsMFAEnabledRemoteAuth,
                      .IsMFARequiredRemoteAuth = directoryDatabase.DirectorySettings.IsMFARequiredRemoteAuth
                    }
                End With
            End With
        Catch ex As Exception
            ' Any exception, including a failed lookup or cast, is logged and returned inside the
            ' result rather than rethrown to the client.
            LogError(ex, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText)
            Return New MFASettingsResult(ex)
        Finally
            Methods.ExitMethod()
        End Try
    End Function

    Private Class Invitation
        Public Property validFrom As Date
        Public Property validTo As Date
        Public Property type As String
        Public Property userName As String
    End Class

    ''' <summary>
    ''' RoomInviteRequest wraps an Invitation through its invitation property, alongside a token, a
    ''' type and an on-air flag.
    ''' </summary>
    Private Class RoomInviteRequest
        Public Property token As String
        Public Property type As String
        Public Property invitation As Invitation
        Public Property isOnAir As Boolean
    End Class

    Public Class BRAccessTokenValidationRequest
        Public Property apiKey As String
        Public Property accessToken As String
    End Class

    ''' <summary>
    ''' The brackets around error are needed because Error is a reserved word in Visual Basic.
    ''' </summary>
    Public Class BRAccessTokenValidationResponse
        Public Property success As Boolean
        Public Property [error] As String
        Public Property id As Integer
        Public Property name As String
        Public Property email As String
        Public Property contributionStreamUrl As String
        Public Property securityGroupId As String
    End Class

#Region "Sources"

    ''' <summary>
    ''' Every failure returns 0 with a message, and success returns the source's reference. The
    ''' checks run in a fixed order: null input, server setting, connection feature, open database,
    ''' legacy database, then database type.
    ''' </summary>
    Public Async Function WriteNewsSource(source As NewsSource) As Task(Of IntegerResult) Implements INewsSr6.WriteNewsSource
        ' This check runs before EnterMethod, so Nothing input returns without an enter or exit
        ' being recorded.
        If (source Is Nothing) Then Return New IntegerResult(0, PlayoutStringResources.NoSourceSpecifiedText)

        EnterMethod()
        If (Not My.Application.RemoteEditServerSettings.UseNewsDatabase) Then
            ' ExitMethod is called by hand here because this return comes before the Try, whose
            ' Finally handles every later path.
            ExitMethod("News database access disabled")
            Return New IntegerResult(0, PlayoutStringResources.RESNotConfiguredToUseMyriadNewsDatabaseText)
        End If

        Try
            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()
            If (Not remoteConnection.CanRemoteAccessMyriadNews) Then
                Reason = "Does not have Myriad News feature"
                LogError()
                Return New IntegerResult(0, Core.My.Resources.RESStringResources.StationNotEnabledForRemoteMyriadNewsAccessText)
            End If

            ' Unlike the neighbouring checks, this return sets no Reason and calls no LogError.
            If (remoteConnection.MyriadNewsDatabase Is Nothing) Then Return New IntegerResult(0, PlayoutStringResources.NoNewsDatabaseOpenText)
            ' The legacy-database setting is checked before the type cast, so a legacy
            ' configuration is reported by its own message even if the cast would fail.
            If (My.Application.RemoteEditServerSettings.IsLegacyNewsSEDatabase) Then
                Reason = "Cannot read News Sources remotely"
                LogError()
                Return New IntegerResult(0, PlayoutStringResources.CannotReadNewsSourcesRemotelyText)
            End If

            ' TryCast yields Nothing for any other database type instead of throwing, which lets
            ' the next check report it as not a News6 database.
            Dim ndb As NewsDatabase = TryCast(remoteConnection.MyriadNewsDatabase, NewsDatabase)
            If (ndb Is Nothing) Then
                Reason = "Not a News6 Database"
                LogError()
                Return New IntegerResult(0, PlayoutStringResources.NotANews6DatabaseText)
            End If

            'Something is changing in the news database so flag for later processing
            Dim result As BooleanResult = Await ndb.WriteNewsSourceAsync(source, True)
            ' When the write fails, its message is passed back and no topic message is sent.
            If (Not result.Result) Then Return New IntegerResult(0, result.FailOrExceptionMessage())

            ' Notification is optional here: with no messaging provider, the write still counts as
            ' a success and the reference is returned.
            If (RemoteEditEngine.Current.AzureMessagingProvider IsNot Nothing) Then
                Dim topicStructure As New TopicStructure(TopicStructure.TopicEnum.NewsDatabase)
                Dim msgSources As New NewsMessage With {.SettingsType = NewsMessage.SettingsTypeEnum.NewsDatabaseConfiguration}
                msgSources.SourceReference = source.Reference
                Await RemoteEditEngine.Current.AzureMessagingProvider.SendTopicMessageAsync(topicStructure, msgSources)
            End If

            ' The source's Reference is read as it stands after the awaited write.
            Return New IntegerResult(source.Reference)
        Catch ex As Exception
            LogError(ex, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText)
            Return New IntegerResult(0, ex)
        Finally
            ExitMethod()
        End Try

    End Function

    ''' <summary>
    ''' References of 0 or less are rejected before any connection lookup. This method has no Try,
    ''' so an exception from the lookup or the send propagates out of the hub call, and it does not
    ''' check the UseNewsDatabase setting.
    ''' </summary>
    Public Async Function StartNewsSource(reference As Integer) As Task(Of BooleanResult) Implements INewsSr.StartNewsSource
        If (reference <= 0) Then Return New BooleanResult(False, PlayoutStringResources.InvalidSourceReferenceText)

        Dim accessFailure As BooleanResult = GetNewsSourceAccessFailure()
        If (accessFailure IsNot Nothing) Then Return accessFailure

        ' Sending the topic message is the whole action, so a missing provider is a failure here,
        ' whereas WriteNewsSource treats it as optional.
        If (RemoteEditEngine.Current.AzureMessagingProvider Is Nothing) Then Return New BooleanResult(False, PlayoutStringResources.NoAzureMessagingProviderText)

        Dim topicStructure As New TopicStructure(TopicStructure.TopicEnum.NewsDatabase)
        Dim msgStartSource As New NewsMessage With {.SettingsType = NewsMessage.SettingsTypeEnum.PollingStartSource}
        msgStartSource.SourceReference = reference
        Await RemoteEditEngine.Current.AzureMessagingProvider.SendTopicMessageAsync(topicStructure, msgStartSource)
        ' Success means only that the start message was sent to the topic; it says nothing about
        ' whether the source actually started.
        Return BooleanResult.TrueResult
    End Function

    ''' <summary>
    ''' Mirrors StartNewsSource step for step, differing only in the PollingStopSource message type.
    ''' </summary>
    Public Async Function StopNewsSource(reference As Integer) As Task(Of BooleanResult) Implements INewsSr.StopNewsSource
        If (reference <= 0) Then Return New BooleanResult(False, PlayoutStringResources.InvalidSourceReferenceText)

        Dim accessFailure As BooleanResult = GetNewsSourceAccessFailure()
        If (accessFailure IsNot Nothing) Then Return accessFailure

        If (RemoteEditEngine.Current.AzureMessagingProvider Is Nothing) Then Return New BooleanResult(False, PlayoutStringResources.NoAzureMessagingProviderText)

        Dim topicStructure As New TopicStructure(TopicStructure.TopicEnum.NewsDatabase)
        Dim msgStopSource As New NewsMessage With {.SettingsType = NewsMessage.SettingsTypeEnum.PollingStopSource}
        msgStopSource.SourceReference = reference
        Await RemoteEditEngine.Current.AzureMessagingProvider.SendTopicMessageAsync(topicStructure, msgStopSource)

        Return BooleanResult.TrueResult
    End Function

    ''' <summary>
    ''' Returns Nothing when access is allowed and a failed result otherwise; callers treat Nothing
    ''' as permission to proceed. The station feature is checked before login, so a station without
    ''' the feature reports that even when no user is logged in.
    ''' </summary>
    Private Function GetNewsSourceAccessFailure() As BooleanResult
        Dim rc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
        rc.UpdateMessageReceivedDate()
        If (Not rc.CanRemoteAccessMyriadNews) Then Return New BooleanResult(False, Core.My.Resources.RESStringResources.StationNotEnabledForRemoteMyriadNewsAccessText)
        If (rc.MyriadUser Is Nothing) Then Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotLoggedInText)
        Return Nothing
    End Function

#End Region

End Class
