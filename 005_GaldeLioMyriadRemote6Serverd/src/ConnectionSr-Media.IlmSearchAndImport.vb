' SignalR hub methods that let a remote client delete a favourites set, search Ilm tracks and
' import an Ilm track into a media item. Each method first looks up the caller's RemoteConnection
' from the SignalR connection id and refreshes its last-message date. It then works through that
' connection's database, favourites and permissions. Exceptions are caught, reported and sent back
' as failed result objects rather than thrown to the client. EnterMethod2 and ExitMethod2 bracket
' every call, and the Finally blocks make sure the exit is always logged. The import does not run
' inline: it is handed to the task manager and the client gets back the task's Guid.
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadCoreGrpc6
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.MyriadMediaEngineCore6.AppLogItemStruct
Imports GaldeLio.MyriadDatabaseCore6.MyriadMedia
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports System.Web.Http
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.CGCommand
Imports GaldeLio.Multimedia6
Imports GaldeLio.Smoothstream6
Imports Newtonsoft.Json
Imports GaldeLio.MyriadCore6
Imports GaldeLio.IlmClient

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

    ''' <summary>
    ''' The checks run in a fixed order: logged in, favourites loaded, title present, permission for
    ''' the set type, and only then the delete. Favourites are initialised before the title is
    ''' checked, so a blank title still triggers initialisation.
    ''' </summary>
    Public Async Function DeleteFavouritesSet(ByVal setType As DbCoreShared.FavouritesTypeEnum, ByVal title As String) As Task(Of BooleanResult) Implements IFavouritesSr.DeleteFavouritesSet
        EnterMethod2(DebugMode.Verbose, "")
        Try
            Dim cc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            cc.UpdateMessageReceivedDate()
            ' The ?. on MyriadUser means a missing user counts as not logged in instead of
            ' throwing.
            If cc.DirectoryDatabase Is Nothing OrElse cc.MyriadUser?.DirectoryPermissions Is Nothing Then
                Append("Not logged in", DebugMode.Verbose, DebugIndent.None)
                Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotLoggedInText)
            End If
            ' Favourites are loaded lazily the first time a connection needs them.
            If cc.Favourites Is Nothing Then
                Dim initResult As BooleanResult = Await cc.InitialiseFavouritesAsync()
                ' A Nothing result and a False result are handled differently. Nothing gets a
                ' generic failure text, while False passes the original fail message and exception
                ' through to the client.
                If initResult Is Nothing Then
                    Append("InitialiseFavouritesAsync returned nothing", DebugMode.Verbose, DebugIndent.None)
                    Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.FailedToInitialiseFavouritesErrorText)
                ElseIf Not initResult.Result Then
                    Append("InitialiseFavouritesAsync returned false: " & initResult.ToString(), DebugMode.Verbose, DebugIndent.None)
                    Return New BooleanResult(initResult.FailMessage, initResult.Exception)
                End If
            End If
            If String.IsNullOrWhiteSpace(title) Then
                Append("Favourites Set Title was empty", DebugMode.Verbose, DebugIndent.None)
                Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.FavouritesSetTitleNotSpecifiedText)
            End If
            With cc.Favourites
                ' A Global set needs shared-set rights and a Personal set needs personal-set
                ' rights. Any other enum value is refused, so a new set type cannot be deleted
                ' until it gets its own case here.
                Select Case setType
                    Case DbCoreShared.FavouritesTypeEnum.Global
                        If Not .CanEditSharedSets() Then
                            Append("not allowed to edit Shared Sets", DebugMode.Verbose, DebugIndent.None)
                            Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotAllowedToEditSharedSetsText)
                        End If
                    Case DbCoreShared.FavouritesTypeEnum.Personal
                        If Not .CanEditPersonalSets() Then
                            Append("not allowed to edit Personal Sets", DebugMode.Verbose, DebugIndent.None)
                            Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotAllowedToEditPersonalSetsText)
                        End If
                    Case Else
                        Append("not allowed", DebugMode.Verbose, DebugIndent.None)
                        Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotAllowedToEditThatSetTypeText)
                End Select
                Dim result As BooleanResult = .DeleteSet(setType, title, False)
                ' Because of the ?., a Nothing result logs an empty value and is still returned to
                ' the client unchanged.
                Append(String.Format("Delete result: '{0}'", result?.ToString()), DebugMode.Verbose, DebugIndent.None)
                Return result
            End With
#Disable Warning BC42105 'Function doesn't return a value on all code paths
        Catch ex As Exception
            ' Any exception, including one from the connection lookup, is reported and becomes a
            ' failed BooleanResult built from the exception.
            ReportError(Nothing, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(ex)
        Finally
            ExitMethod2(DebugMode.Verbose, "")
        End Try
#Enable Warning BC42105 'Function doesn't return a value on all code paths
    End Function

    ''' <summary>
    ''' No login or permission check is made here. The query and parameters go straight to the media
    ''' database search, and CancellationToken.None means the search cannot be cancelled through
    ''' this call.
    ''' </summary>
    Public Async Function RequestIlmTrackSearch(query As String, params As SearchCommercialParameters) As Task(Of ObjectResult(Of List(Of AssetsResultDto))) Implements IIlmSr.RequestIlmTrackSearch
        EnterMethod2(DebugMode.Verbose, "")
        Try
            Dim cc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            cc.UpdateMessageReceivedDate()
            Return Await cc.MyriadDatabase.Media.RequestIlmTrackSearchAsync(query, params, CancellationToken.None)
        Catch ex As Exception
            ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of List(Of AssetsResultDto))(ex)
        Finally
            ExitMethod2(DebugMode.Verbose, "")
        End Try
    End Function

    ''' <summary>
    ''' Three gates must pass before any task exists: media editing is enabled for the station, a
    ''' user is logged in, and that user may edit the destination media item. After that the task is
    ''' created, registered, prepared and started. On success the client gets the task's Guid.
    ''' </summary>
    Public Async Function ImportIlmTrackByTask(ilmId As IlmTrackIdentifier, mediaId As Integer, params As ImportMediaFileParams, callbackId As Integer) As Task(Of GuidResult) Implements IIlmSr.ImportIlmTrackByTask
        EnterMethod2(DebugMode.Verbose, "")
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Dim st As DateTime = DateTime.UtcNow
        Try
            Dim result As BooleanResult
            Dim cc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            cc.UpdateMessageReceivedDate()
            Dim additionalProperties As New Dictionary(Of String, String)
            If Not cc.CanRemoteEditMedia Then
                ' Rejections are written to the connection's log as warnings, so refused imports
                ' stay visible even though the client only gets a message.
                cc.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.MediaSourceResources.CannotImportILikeMusicTrack0Into1MediaEditingNotEnabledForStationText, ilmId, mediaId), AppLogItemStruct.SourceTypeEnum.User, RemoteLogging.LoggingLevelEnum.Warning)
                Return New GuidResult(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.RemoteEditingFeaturesAreNotEnabledForThisStationText)
            End If
            If cc.MyriadUser Is Nothing Then
                Return New GuidResult(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.UserNotLoggedInText)
            End If
            If Not DbCoreShared.CanEditMediaItem(mediaId, cc.MyriadUser, True) Then
                cc.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.MediaSourceResources.RejectedImportILikeMusicTrack0To1UserDoesNotHavePermissionsToEditDestinationItemText, ilmId, mediaId), AppLogItemStruct.SourceTypeEnum.User, RemoteLogging.LoggingLevelEnum.Warning)
                Return New GuidResult(Nothing, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionsToEditDestinationMediaItemValueText, mediaId))
            End If
            Dim sid = cc.SessionId.Replace("urn:uuid:", "")
            cc.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.MediaSourceResources.ImportingILikeMusicTrackMediaFile0IntoByTaskText, ilmId, mediaId), AppLogItemStruct.SourceTypeEnum.User, LoggingLevelEnum.Information)
            ' Or adds Overwrite to whatever flags the client sent, so the import always runs with
            ' Overwrite set and the client's other flags are kept.
            params.Flags = params.Flags Or ImportMediaFileParams.ImportFlags.Overwrite
            ' callbackId ties the new task to the calling client's callbacks.
            Dim newTask As ImportMediaMyriadTask = Await CreateConnectionMyriadTaskAsync(Of ImportMediaMyriadTask)(cc, callbackId, True)

            ' The task is registered with the manager before it is prepared. Because of that, each
            ' later failure path must remove it again so no unprepared or unstarted task is left
            ' behind.
            result = Await RemoteEditEngine.Current.TaskManager.AddNewTaskAsync(newTask)
            If Not result.Result Then
                Return New GuidResult(result)
            End If
            ' The track identifier is passed as the task's Filename through ToString. The source
            ' file is deleted once the import succeeds.
            Dim newParams As New ImportMediaMyriadTask.ImportMediaTaskParams With {.Filename = ilmId.ToString, .MediaId = mediaId, .ImportParams = params, .DeleteSourceFileOnSuccess = True}
            result = Await newTask.PrepareTaskAsync(newParams, RemoteEditEngine.Current.TaskManager)
            If Not result.Result Then
                Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(newTask.TaskGuid)
                Return New GuidResult(result)
            End If

            ' The metrics event is recorded whether or not the start succeeded.
            ' ConnectionHasNewsDatabase is sent as the text form of the Boolean.
            result = newTask.StartTask()
            additionalProperties("SourceType") = "MediaFile"
            additionalProperties("ConnectionHasNewsDatabase") = CStr(cc.MyriadNewsDatabase IsNot Nothing)
            _Metrics.TrackEvent("ImportMediaItem", additionalProperties, Nothing)
            If result.Result Then
                Return New GuidResult(newTask.TaskGuid)
            Else
                Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(newTask.TaskGuid)
                Return New GuidResult(result)
            End If
        Catch ex As Exception
            ' The message returned by ReportError becomes the GuidResult's fail message, together
            ' with the exception.
            Dim msg = ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New GuidResult(msg, ex)
        Finally
            ExitMethod2(DebugMode.Verbose, "")
        End Try
    End Function

End Class
