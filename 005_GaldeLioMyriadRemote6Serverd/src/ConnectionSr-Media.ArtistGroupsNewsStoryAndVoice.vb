' Exposes SignalR hub calls that let a remote client restore an artist group, add an artist to a
' group, read a news story and get default AI voice settings. Each call looks up the caller's
' connection object from the SignalR connection id through RemoteConnectionManager, then hands the
' work to that connection's database objects. Any exception is caught and returned inside a failed
' result, so the client gets a result object and not a hub error. The news and voice calls also
' refresh the connection's message-received date and check a station feature before doing any
' work.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.Multimedia6
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IVoiceTracksSr
    Implements ICredentialsSr
    Implements IDatabaseSr
    Implements IFavouritesSr
    Implements Core.News.INewsSr
    Implements INewsSr6
    Implements IOcpSr
    Implements IPlayHistorySr
    Implements MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager
    Implements IReportsSr
    Implements IAnalysisSr
    Implements ISessionSr
    Implements IStationSr
    Implements ITasksSr
    Implements IConnectionSr
    Implements IDirectorySr
    Implements IImporterGroupsSr
    Implements ILogSr
    Implements IMediaSr
    Implements IScheduleSr
    Implements ISecuritySr

#Region "IMediaSr"

    ''' <inheritdoc/>
    Public Async Function RestoreArtistGroup(artistGroupId As Integer) As Task(Of BooleanResult) Implements IMediaSr.RestoreArtistGroup
        ___BRDebug.EnterMethod2(Of DebugMode)(DebugMode.Verbose, "")

        Try

            ' The connection is looked up again on every call. A failure here, or in the database
            ' call below, ends up in the Catch and becomes a failed BooleanResult.
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId, True)

            Return Await connection.MyriadDatabase.Media.RestoreArtistGroupAsync(artistGroupId)

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            ' The exception goes back inside the result, so the client receives False with its
            ' details.
            Return New BooleanResult(False, ex)
        Finally
            ___BRDebug.ExitMethod2(Of DebugMode)(DebugMode.Verbose, "")
        End Try
    End Function

    ''' <inheritdoc/>
    Public Async Function AddArtistToArtistGroup(artistGroupId As Integer, artistId As Integer, flags As MyriadMedia.WriteArtistGroupFlags) As Task(Of BooleanResult) Implements IMediaSr.AddArtistToArtistGroup
        ___BRDebug.EnterMethod2(Of DebugMode)(DebugMode.Verbose, "")

        Try

            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId, True)

            ' The flags are passed through unchanged, so this hub method adds no rules of its own
            ' for how the write behaves.
            Return Await connection.MyriadDatabase.Media.AddArtistToArtistGroupAsync(artistGroupId, artistId, flags)

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New BooleanResult(False, ex)
        Finally
            ___BRDebug.ExitMethod2(Of DebugMode)(DebugMode.Verbose, "")
        End Try
    End Function


#End Region

#Region "INewsSr"

    ''' <inheritdoc/>
    Public Async Function ReadNewsStory(reference As Integer) As Task(Of ObjectResult(Of MyriadDatabaseCore6.News.Stories.Story)) Implements INewsSr6.ReadNewsStory
        ___BRDebug.EnterMethod2(Of DebugMode)(DebugMode.Verbose, "reference" & reference)

        Try


            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            ' This runs before the feature and database checks, so a request that is later turned
            ' away still updates the date.
            connection.UpdateMessageReceivedDate()

            ' The feature check comes before the database check. A station without remote news
            ' access gets the not-enabled message even when no news database is open.
            If connection.CanRemoteAccessMyriadNews = False Then

                ___BRDebug.Append("Does not have Myriad News feature", DebugMode.Verbose, DebugIndent.None)

                Return New ObjectResult(Of MyriadDatabaseCore6.News.Stories.Story)(Nothing, Core.My.Resources.RESStringResources.StationNotEnabledForRemoteMyriadNewsAccessText)

            End If

            ' return error message if the database is not open

            If connection.MyriadNewsDatabase Is Nothing Then
                ' A failure here carries no exception, only a message string with a Nothing value.
                Return New ObjectResult(Of MyriadDatabaseCore6.News.Stories.Story)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoNewsDatabaseOpenText)
            End If

            ' The request is logged with its story reference before the read, so the log entry
            ' appears even if the read then fails.
            connection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReadingStoryReferenceValueText, reference), MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.Remote, Core.RemoteLogging.LoggingLevelEnum.Normal)

            ' The result of the read is returned as it is.
            Return Await connection.MyriadNewsDatabase.ReadStoryAsync(reference)

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of MyriadDatabaseCore6.News.Stories.Story)(ex)
        Finally
            ___BRDebug.ExitMethod2(Of DebugMode)(DebugMode.Verbose, "")
        End Try

    End Function


#End Region


#Region "IVoiceTrackSr"

    Public Async Function GetDefaultVoiceSettings(stationId As Integer, settings As MyriadDatabaseCore6.StationSettings.AiVoiceLinkSettingsClass, voiceReference As String) As Task(Of StringResult) Implements IVoiceTracksSr.GetDefaultVoiceSettings
        ___BRDebug.EnterMethod2(Of DebugMode)(DebugMode.Verbose, "stationId" & stationId)
        Try


            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            connection.UpdateMessageReceivedDate()

            ' A negative id, such as -1, is replaced by the connection's own station id. The
            ' feature check below uses connection.StationId in either case.
            If stationId < 0 Then
                stationId = connection.StationId
            End If

            ' check to see that this connection has a subscription

            If Await connection.MyriadDatabase.IsStationFeatureEnabledAsync(connection.StationId, MyriadDatabaseCore6.Stations.EnablerCodeFeaturesFlags.ScheduleAIVoiceLink) = False Then

                ___BRDebug.Append("Does not have Schedule AI Voice Link feature", DebugMode.Verbose, DebugIndent.None)

                Return New StringResult With {
                    .FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ThisStationIsNotEnabledForAIVoiceLinksText
                }

            End If


            ' Only the ElevenLabs source is handled. Every other VoiceSource value returns a
            ' failed StringResult and makes no call to a generator.
            Select Case settings.VoiceSource

                Case MyriadDatabaseCore6.StationSettings.AiVoiceLinkSettingsClass.VoiceSourceEnum.ElevenLabs

                    ' we're dealing with ElevenLabs settings, so we want to get the voice settings for that

                    Dim ReturnValue = Await MyriadDatabaseCore6.ElevenLabsAiVoiceLinkGenerator.GetVoiceSettingsAsync(voiceReference, settings)


                    ' The voice settings object is serialized to JSON with Newtonsoft, so the
                    ' client receives it as a plain string inside StringResult.
                    Return New StringResult(Newtonsoft.Json.JsonConvert.SerializeObject(ReturnValue))

                Case Else
                    ' we don't support the voice source
                    Return New StringResult With {
                        .FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.VoiceSourceNotSupportedForGettingDefaultVoiceSettingsText
                    }
            End Select


        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            ' Unlike the other failure paths, this one passes the exception in and uses no
            ' FailMessage.
            Return New StringResult(Nothing, ex)
        Finally
            ' Finally also runs after the early feature-check return, so each enter trace has a
            ' matching exit.
            ___BRDebug.ExitMethod2(Of DebugMode)(DebugMode.Verbose, "")
        End Try
    End Function
#End Region

End Class
