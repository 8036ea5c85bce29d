Imports GaldeLio.Common6
Imports GaldeLio.IlmClient
Imports GaldeLio.IlmClient.Core
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadCore6.IStationExtensions
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.IExecutedPlankExtensions
Imports GaldeLio.MyriadPlayoutCore6.IPlankExtensions
Imports GaldeLio.MyriadPlayoutCore6.Serverd
Imports GaldeLio.MyriadPlayoutCore6.Serverd.ListRequests
Imports GaldeLio.MyriadRemote6.Serverd.RemoteConnectionManager

Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.Simulcast
Imports GaldeLio.SmoothStream6
Imports Microsoft.AspNet.SignalR
Imports Newtonsoft.Json
Imports PlayoutBaseResources = GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IStationSr

    ''' <summary>
    ''' Reads a station's Bluesky lists. It loads the station's stored OCP settings, builds
    ''' credentials from them with the password decrypted, and validates them through
    ''' ValidateStationCredentials, whose successful result carries the lists. Any other credentials
    ''' type is refused, and any exception becomes a failed result.
    ''' </summary>
    Public Async Function ReadSocialMediaLists(stationId As Integer, usingCredentials As CredentialsTypeEnum) As Task(Of ReadSocialMediaListsResult) Implements IStationSr.ReadSocialMediaLists
        Try
            Dim targetConnection As RemoteConnection
            Dim remoteConnection = GetFromSessionId(Context.ConnectionId)
            ' targetConnection and remoteConnection refer to the same connection, so the two names
            ' are used interchangeably below.
            targetConnection = remoteConnection
            targetConnection.UpdateMessageReceivedDate()

            ' A negative stationId falls back to the connection's own station. For example, -1 on
            ' a connection whose StationId is 4 reads station 4. If that is also negative, the
            ' next check refuses the call.
            If stationId < 0 Then stationId = targetConnection.StationId

            If stationId < 0 Then
                Dim failMessage = DatabaseResources.NoStationSelectedText
                Debug.Append(failMessage)

                Return New ReadSocialMediaListsResult(successful:=False) With {.FailMessage = DatabaseResources.NoStationSelectedText}
            End If

            Select Case usingCredentials
                Case CredentialsTypeEnum.Bluesky
                    ' The credentials come from the database settings for the station, never from
                    ' the caller.
                    Dim ocpStationSettings = Await remoteConnection.MyriadDatabase.OcpStorage.ReadStationSettingsAsync(stationId)

                    If ocpStationSettings Is Nothing Then
                        Dim failMessage = "No OCP Station Settings found"
                        Debug.Append(failMessage)
                        Return New ReadSocialMediaListsResult(successful:=False) With {.FailMessage = PlayoutBaseResources.NoOCPStationSettingsFoundText}
                    End If

                    ' The stored password is decrypted here, so validation receives plain text,
                    ' and BlueskyViaUrl supplies the host name.
                    Dim credentialsParam = New WriteCredentialsParam With {.CredentialsType = CredentialsTypeEnum.Bluesky, .Username = ocpStationSettings.BlueskyIdentity, .Password = OcpShared.DecryptPassword(ocpStationSettings.BlueskyPassword), .HostName = ocpStationSettings.BlueskyViaUrl}

                    Dim validateResult As ValidateStationCredentialsResult = Await ValidateStationCredentials(stationId, credentialsParam)

                    ' A failed validation is rewrapped, so its failure details reach the caller
                    ' instead of a list.
                    If CommonMethods.IsSuccess(validateResult) = False Then Return New ReadSocialMediaListsResult(validateResult)

                    ' The DirectCast expects a successful Bluesky validation to be a
                    ' ValidateBlueskyCredentialsResult. Any other type throws
                    ' InvalidCastException, which the Catch below turns into a failed result.
                    Return New ReadSocialMediaListsResult(successful:=True) With {.Lists = DirectCast(validateResult, ValidateBlueskyCredentialsResult).BlueskyLists}
                Case Else
                    Dim failMessage = "Invalid Credentials Type"
                    Debug.Append(failMessage)
                    ' Only FailMessage is set on this result, so success is left at the type's
                    ' default.
                    Return New ReadSocialMediaListsResult With {.FailMessage = PlayoutBaseResources.InvalidCredentialsTypeText}
            End Select

        Catch ex As Exception
            ' The text ReportError returns is not used here. The result is built from the
            ' exception alone.
            ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ReadSocialMediaListsResult(ex)
        End Try
    End Function

#Region "ExtraInfo"

    ''' <summary>
    ''' Returns the connection settings of a station, keyed by its family-settings station. Checks
    ''' run in order: remote administration, login, permission, station existence, then licence. The
    ''' first failure decides the message.
    ''' </summary>
    Public Async Function ReadStationConnections(stationId As Integer) As Task(Of ObjectResult(Of List(Of SettingsBase))) Implements IStationSr.ReadStationConnections

        Try
            Dim targetConnection As RemoteConnection
            Dim remoteConnection = GetFromSessionId(Context.ConnectionId)
            targetConnection = remoteConnection
            targetConnection.UpdateMessageReceivedDate()

            ' This rejection goes to the connection log, while the permission and existence
            ' failures below only reach the debug trace.
            If targetConnection.CanRemoteAdminister = False Then
                remoteConnection.AddToLog(PlayoutBaseResources.RejectedReadStationConnectionsRemoteAdminNotEnabledText, AppLogItemStruct.SourceTypeEnum.Playout, RemoteLogging.LoggingLevelEnum.ServerGeneral)

                Return New ObjectResult(Of List(Of SettingsBase))(Nothing, RemoteResources.RemoteAdminFeaturesNotEnabledErrorText)
            End If

            ' A missing user, permission set or General section each count as not logged in, which
            ' lets the next line dereference General directly.
            If targetConnection.MyriadUser?.MyriadPermissions?.General Is Nothing Then Return New ObjectResult(Of List(Of SettingsBase)) With {.FailMessage = GeneralResources.NotLoggedInText}

            If targetConnection.MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings = False Then
                Dim debugStringA = "Doesn't have CanEditDatabaseSettings permissions"
                Debug.Append(debugStringA)
                Return New ObjectResult(Of List(Of SettingsBase))(Nothing, PlayoutBaseResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText)
            End If

            ' Existence is checked before licensing, so an unknown id gets its own message.
            Dim stationInfo = Await targetConnection.MyriadDatabase.ReadStationInfoAsync(stationId, True)
            If stationInfo Is Nothing Then
                Dim debugString = $"Station {stationId} does not exist"
                Debug.Append(debugString)
                Return New ObjectResult(Of List(Of SettingsBase))(Nothing, String.Format(PlayoutBaseResources.StationValueDoesNotExistInThisDatabaseText, stationId))
            End If

            Dim stationEnabler = Await targetConnection.MyriadDatabase.ReadStationEnablerCodeAsync(stationId, True, False, True)

            ' One of AnywherePlus, AnywherePro or AnywhereNews is enough. A missing enabler record
            ' is refused like a station with none of them.
            If stationEnabler Is Nothing OrElse (stationEnabler.AnywherePlus = False AndAlso stationEnabler.AnywherePro = False AndAlso stationEnabler.AnywhereNews = False) Then
                remoteConnection.AddToLog(PlayoutBaseResources.RejectedWriteStationSettingsRemoteAdminNotEnabledText, AppLogItemStruct.SourceTypeEnum.Playout, RemoteLogging.LoggingLevelEnum.ServerGeneral)
                Return New ObjectResult(Of List(Of SettingsBase))(Nothing, RemoteResources.RemoteAdministrationFeaturesAreNotEnabledForThisStation)
            End If

            ' Licensing was checked for stationId, but connections are read for
            ' FamilySettingsStationId, so stations sharing family settings get the same list.
            Dim readResult = Await remoteConnection.MyriadDatabase.ReadStationConnectionsAsync(stationInfo.FamilySettingsStationId)

            Debug.Append($"Result {readResult?.ToString}")
            ' The database result is returned unchanged, including any failure message it carries.
            Return readResult

        Catch ex As Exception
            ' Any exception, including one from the connection lookup, becomes a failed result
            ' whose message is the text ReportError returns, with the exception attached.
            Dim failMessage = ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of List(Of SettingsBase))(failMessage, ex)
        End Try

    End Function



#End Region

End Class
