' Handles SignalR requests from remote clients: it restores a previous version of a media item,
' reads and writes media ranges, and reads media custom field types. Each call finds the caller's
' RemoteConnection by its SignalR connection id, stamps its message-received date, and checks
' feature flags and permissions where the operation needs them. It then hands the work to the
' database layer and wraps the outcome in a BooleanResult or ObjectResult. An exception raised
' inside a call is reported through the debug helper and returned as a failed result, not thrown
' to the client.
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadCore6.EngineItems
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Workflows
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports GaldeLio.MyriadRemote6.Serverd.RemoteLogging
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.MyriadMediaEngineCore6.MyriadWavMetaDataPro
Imports GaldeLio.MyriadPlayoutCore6.EngineItems
Imports GaldeLio.MyriadRemote6.Core.My.Resources
Imports GaldeLio.MyriadRemote6.Serverd.Controllers
Imports GaldeLio.MyriadRemote6.Serverd.RemoteModels.SignalR
Imports GaldeLio.MyriadRemote6.Core.STL
Imports System.Data.SqlClient
Imports GaldeLio.MyriadDatabaseCore6.Messaging
Imports GaldeLio.MyriadMediaEngineCore6.RemoteModels.SignalREntities


Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)


#Region "ranges"

    ''' <summary>
    ''' Checks run in a fixed order: first the station-level remote media editing flag, then edit
    ''' permission on the destination item only. Each check logs a warning and returns its own
    ''' failure message.
    ''' </summary>
    Public Async Function RestorePreviousVersion(sourceMediaId As Integer, destMediaId As Integer, deletedDateUtc As Date, callerReference As Double) As Task(Of BooleanResult)

        Dim bResult As BooleanResult

        Try
            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId())

            remoteConnection.UpdateMessageReceivedDate()

            If Not remoteConnection.CanRemoteEditMedia() Then
                remoteConnection.AddToLog(String.Format(PlayoutStringResources.RejectedRestoreMediaMediaEditingNotEnabledForStationText, sourceMediaId), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Warning)
                Return New BooleanResult(False, DatabaseResources.RemoteEditingFeaturesAreNotEnabledForThisStationText)
            End If

            'get permissions
            If DbCoreShared.CanEditMediaItem(destMediaId, remoteConnection.MyriadUser, True) = False Then
                remoteConnection.AddToLog(String.Format(PlayoutStringResources.RejectedRestoreMediaIntoMediaIDNoPermissionsToDeleteItemText, destMediaId), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Warning)
                Return New BooleanResult(False, String.Format(PlayoutStringResources.NoPermissionsToRestoreIntoMediaIDValueText, destMediaId))
            End If

            ' Passes Nothing as the final argument and returns the database layer's result to the
            ' caller unchanged.
            Dim result As BooleanResult = Await remoteConnection.MyriadDatabase.Media.RestorePreviousVersionAsync(sourceMediaId, destMediaId, deletedDateUtc, Nothing)

            ' Only a non-null result whose Result is True is logged as a success. A Nothing result
            ' is logged as a failure and is still returned as Nothing. The deletion time is
            ' converted from UTC to local time for the log text only.
            If result IsNot Nothing AndAlso result.Result = True Then remoteConnection.AddToLog(String.Format(PlayoutStringResources.RestoreDeletedIntoMediaItemText, sourceMediaId, deletedDateUtc.ToLocalTime, destMediaId), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal) Else remoteConnection.AddToLog(String.Format(PlayoutStringResources.RestoreDeletedIntoMediaItemFailedText, sourceMediaId, deletedDateUtc.ToLocalTime, destMediaId), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)

            Return result
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            ' bResult is assigned only here, because the successful path returns directly from
            ' inside the Try.
            bResult = New BooleanResult(False, ex)
        Finally

        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Apart from the session lookup, there is no feature or permission check, so any connected
    ''' caller can read the ranges.
    ''' </summary>
    Public Async Function ReadMediaRanges() As Task(Of ObjectResult(Of List(Of MediaRange))) Implements IVoiceTracksSr.ReadMediaRanges

        Try
            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId())

            remoteConnection.UpdateMessageReceivedDate()

            Dim result As List(Of MediaRange) = Await remoteConnection.MyriadDatabase.Media.ReadMediaRangesAsync

            Return New ObjectResult(Of List(Of MediaRange))(result)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of List(Of MediaRange))(ex)
        Finally

        End Try
    End Function

    Public Async Function WriteMediaRanges(ranges As List(Of MediaRange)) As Task(Of BooleanResult) Implements IVoiceTracksSr.WriteMediaRanges

        Try

            ' Nothing is tested before the connection lookup, so a missing list fails without
            ' touching the session or updating its received date.
            If ranges Is Nothing Then
                Return New BooleanResult() With {.FailMessage = PlayoutStringResources.NoRangesWereSuppliedText}
            End If

            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId())

            With remoteConnection

                .UpdateMessageReceivedDate()

                ' The station-level remote admin flag is checked before any user permission. A
                ' rejection here is logged at Normal level, not as a warning.
                If Not .CanRemoteAdminister Then
                    remoteConnection.AddToLog(PlayoutStringResources.RejectedWriteMediaRangesRemoteAdminNotEnabledText, AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)
                    Return New BooleanResult(False, RemoteResources.RemoteAdminFeaturesNotEnabledErrorText)
                End If

                'check credentials have rights
                If .MyriadUser?.MyriadPermissions?.General Is Nothing Then Return New BooleanResult() With {.FailMessage = GeneralResources.NotLoggedInText}

                ' Getting here means the null-conditional chain just above found a user,
                ' permissions and General permissions. Those members can therefore be accessed
                ' directly here.
                If Not .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
                    ___BRDebug.Append("Doesn't have CanEditDatabaseSettings permissions", DebugMode.Debug, DebugIndent.None)
                    Return New BooleanResult(False, PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText)
                End If

                ' The Using block disposes the connection on every exit, including the Return
                ' inside it and any exception.
                Using dbConnection As SqlConnection = Await .MyriadDatabase.GetNewDbConnectionAsync(False)

                    ' Writes the ranges synchronously on the new connection, even though the
                    ' surrounding method is async.
                    Dim result As BooleanResult = MyriadMedia.WriteMediaRanges(dbConnection, ranges)

                    ' If result is Nothing, result?.Result = True evaluates to Nothing, which If
                    ' treats as False. In that case nothing is logged or published.
                    If result?.Result = True Then
                        remoteConnection.AddToLog(PlayoutStringResources.WrittenMediaRangesText, AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)

                        ' A settings-changed topic message is published only after a successful
                        ' write, and only when a messaging provider is configured.
                        If RemoteEditEngine.Current.AzureMessagingProvider IsNot Nothing Then
                            Dim topic As New MyriadCore6.ServiceMessaging.TopicStructure(MyriadCore6.ServiceMessaging.TopicStructure.TopicEnum.SystemSettingsChanged)

                            Dim msg As New SettingsChangedMessage With {
                                .SettingsType = SettingsChangedMessage.SettingsTypeEnum.RemoteSharingRule
                            }

                            Await RemoteEditEngine.Current.AzureMessagingProvider.SendTopicMessageAsync(topic, msg)
                        End If
                    End If

                    ' When result is Nothing, the interpolation produces "Result " with nothing
                    ' after it.
                    ___BRDebug.Append2(___BRDebug.DebugMode, $"Result {result?.ToString}")

                    Return result
                End Using
            End With
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            ' Database or messaging exceptions are caught here too. The message "couldn't find
            ' connection" is used whatever the cause.
            Return New BooleanResult(ex)
        Finally

        End Try
    End Function

#End Region

#Region "Media Custom Fields"

    ''' <summary>
    ''' Gets all media custom field types
    ''' </summary>
    ''' <returns></returns>
    Public Async Function ReadMediaCustomFieldTypes() As Task(Of ObjectResult(Of List(Of MediaCustomFieldType))) Implements IMediaSr.ReadMediaCustomFieldTypes

        Try
            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId())

            remoteConnection.UpdateMessageReceivedDate()

            ' Reads from the database object itself, not from its Media member. As with the ranges
            ' read, no permission check is applied.
            Dim result As List(Of MediaCustomFieldType) = Await remoteConnection.MyriadDatabase.ReadMediaCustomFieldTypesAsync()

            Return New ObjectResult(Of List(Of MediaCustomFieldType))(result)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            ' The exception is wrapped in the ObjectResult, so the client receives the failure
            ' instead of a list.
            Return New ObjectResult(Of List(Of MediaCustomFieldType))(ex)
        End Try
    End Function

#End Region

End Class
