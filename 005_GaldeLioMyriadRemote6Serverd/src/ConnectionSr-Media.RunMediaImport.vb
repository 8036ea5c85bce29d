' Server-side SignalR hub methods for remote media import: preview what an import would do, start
' the real import as a background task, and list earlier import reports. Each method first looks
' up the caller's RemoteConnection from the SignalR connection id and marks it active; if that
' lookup throws, the method stops and returns a not-authenticated result. The import run resolves
' file paths against a per-connection staging folder, then registers, prepares and starts a
' MediaListImporterMyriadTask whose progress events are pushed back to the calling client only.
Imports GaldeLio.Common6
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.MediaImportWizard
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
  Inherits Hub(Of ICallbackSr)

#Region "Media Import"

  Public Async Function GetMediaImportDestinationSummary(stationId As Integer, items As List(Of MediaImportItem), settings As RemoteMediaImporterSettings) As Task(Of ObjectResult(Of MediaImportSummary)) Implements IMediaSr.GetMediaImportDestinationSummary
    Dim remoteConnection As RemoteConnection = Nothing
    Try
      ' Any exception here, not only a missing session, is reported to the client as not
      ' authenticated.
      remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      remoteConnection.UpdateMessageReceivedDate()
    Catch ex As Exception
      DebugMethod($"No remote connection for Session Id {Context.ConnectionId}")
      Return New ObjectResult(Of MediaImportSummary)(Nothing, GeneralResources.NotAuthenticatedText)
    End Try

    Try
      Dim stationInfo = remoteConnection.MyriadDatabase.GetStationInfo(stationId)
      Dim importer As New MediaImporter(remoteConnection.MyriadDatabase, My.Application.SharedSettings.ProfileName, stationInfo, remoteConnection.MyriadDatabase.CurrentUser, settings.UpdateExistingMediaItemsMode)
      ' The importer is initialised first, then configured from the client settings, then given
      ' the items, and only then asked for a summary.
      Await importer.InitialiseAsync()

      With importer
        .SetCategory = settings.SetCategory
        .Category = settings.Category
        .MediaAllocationType = settings.MediaAllocationType
        .MediaIdOffset = settings.MediaIdOffset
        .SanitiseTitleArtistChevrons = settings.SanitiseTitleArtistChevrons
        .SetSchedulingInhibited = settings.SetSchedulingInhibited
        .SchedulingInhibited = settings.SchedulingInhibited
        .SetItemType = settings.SetItemType
        .ItemType = settings.ItemType
        .StartMediaId = settings.StartMediaId
        .UseMediaIdOffset = settings.UseMediaIdOffset
        .OverwriteMode = settings.OverwriteMode
        .IsRemoteMode = True
      End With

      importer.SetItems(items)
      ' The summary is built with the client's MaxPreviewItems, and the same limit is passed to
      ' GetSummary so the returned preview matches what was built.
      Await importer.CreateSummaryAsync(MediaImporter.CreateSummaryEnum.All, False, True, True, settings.MaxPreviewItems)
      Dim summary = importer.GetSummary(settings.MaxPreviewItems)

      Return New ObjectResult(Of MediaImportSummary)(summary)
    Catch ex As Exception
      AppendException(ex)
      remoteConnection.AddToLog(String.Format(GeneralResources.CreatingImportSummaryForFailedColonText, ex.Message), AppLogItemStruct.SourceTypeEnum.System, RemoteLogging.LoggingLevelEnum.Error)
      ' The client gets the exception type name and its HResult as eight hex digits, e.g. HResult
      ' -2147024894 becomes "80070002"; the full message goes only to the connection log.
      Return New ObjectResult(Of MediaImportSummary)(Nothing, String.Format(PlayoutStringResources.CreatingImportSummaryFailedErrorHexCodeText, ex.GetType().Name, ex.HResult.ToString("X8")))
    End Try
  End Function

  Public Async Function RunMediaImport(stationId As Integer, items As List(Of MediaImportItem), settings As RemoteMediaImporterSettings) As Task(Of BooleanResult) Implements IMediaSr.RunMediaImport
    Dim remoteConnection As RemoteConnection = Nothing
    Try
      remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      remoteConnection.UpdateMessageReceivedDate()
    Catch ex As Exception
      DebugMethod($"No remote connection for Session Id {Context.ConnectionId}")
      Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
    End Try

    ' A negative station id means the connection's own station, floored at 0.
    If stationId < 0 Then
      stationId = Max(remoteConnection.StationId, 0)
    End If

    Dim callback = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()

    ' These handlers forward progress events to this client alone, tagged with settings.CallbackId
    ' so the client can match them to its request.
    Dim progressCurrentActionCaptionChangedHandler As New ProgressClass.CurrentActionCaptionChangedEventEventHandler(
      Sub(sender, caption)
        callback?.Clients?.Client(remoteConnection.SessionId).ProgressCurrentActionCaptionChanged(settings.CallbackId, caption)
      End Sub)
    Dim progressPropertyChangedHandler As New ProgressClassTracker.ProgressActionItemPropertyChangedEventHandler(
      Sub(action, e)
        callback?.Clients?.Client(remoteConnection.SessionId).ProgressPropertyChanged(settings.CallbackId, action, e)
      End Sub)

    Dim progressTracker As ProgressClassTracker = New ProgressClassTracker()
    AddHandler progressTracker.CurrentActionCaptionChangedEvent, progressCurrentActionCaptionChangedHandler
    AddHandler progressTracker.ProgressActionItemPropertyChanged, progressPropertyChangedHandler

    Dim stagingFolder As String = System.IO.Path.Combine(My.Application.RemoteEditServerSettings.StagingDirectory, Context.ConnectionId)
    ' The trailing separator makes the prefix test below strict, so a sibling folder whose name
    ' merely begins with this connection id does not match.
    Dim stagingRoot As String = System.IO.Path.GetFullPath(stagingFolder).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
    For Each item In items
      ' Relative names are placed under the staging folder; rooted paths are passed through
      ' unchanged.
      If item.MediaFile > "" And Not System.IO.Path.IsPathRooted(item.MediaFile) Then
        Dim combinedPath As String = System.IO.Path.Combine(stagingFolder, item.MediaFile)
        ' GetFullPath collapses ".." segments, so a name such as "..\other\a.mp3" resolves outside
        ' the staging root and the whole batch is rejected before any task exists. Items checked
        ' before the bad one already have ResolvedMediaFile set.
        If Not System.IO.Path.GetFullPath(combinedPath).StartsWith(stagingRoot, StringComparison.OrdinalIgnoreCase) Then
          Return New BooleanResult(False, $"Invalid media file path: {item.MediaFile}")
        End If
        item.ResolvedMediaFile = combinedPath
      Else
        item.ResolvedMediaFile = item.MediaFile
      End If
    Next


    Dim myriadTask As MediaListImporterMyriadTask = Await CreateConnectionMyriadTaskAsync(Of MediaListImporterMyriadTask)(remoteConnection, settings.CallbackId, True)


    Dim mediaListImporterMyriadTaskParams = New MediaListImporterMyriadTask.MediaListImporterMyriadTaskParams()
    mediaListImporterMyriadTaskParams.StationInfo = remoteConnection.MyriadDatabase.GetStationInfo(stationId)
    mediaListImporterMyriadTaskParams.Settings = settings
    mediaListImporterMyriadTaskParams.ProgressTracker = progressTracker
    mediaListImporterMyriadTaskParams.FileExtension = settings.ListFileExtension
    ' ToList gives the task its own list, but the items inside are the same objects, carrying the
    ' ResolvedMediaFile values set above.
    mediaListImporterMyriadTaskParams.Items = items.ToList()
    myriadTask.Params = mediaListImporterMyriadTaskParams

    Dim res = Await RemoteEditEngine.Current.TaskManager.AddNewTaskAsync(myriadTask)
    ' A missing or failed result from the task manager is returned to the client as it is.
    If res Is Nothing OrElse Not res.Result Then
      Return New BooleanResult(res)
    End If

    res = Await myriadTask.PrepareTaskAsync(myriadTask.Params, RemoteEditEngine.Current.TaskManager)
    If res Is Nothing OrElse Not res.Result Then
      Return New BooleanResult(res)
    End If

    ' The client is asked to show a progress display only when it supplied a non-zero callback id.
    If settings.CallbackId <> 0 Then
      callback?.Clients?.Client(remoteConnection.SessionId).ProgressRequestDisplay(settings.CallbackId, progressTracker)
    End If

    ' StartTask is not awaited, so the method returns once the task has started. Progress after
    ' that reaches the client only through the handlers above.
    res = myriadTask.StartTask()
    ' A task that fails to start is removed so it does not stay registered with the task manager.
    If Not res.Result Then Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(myriadTask.TaskGuid)
    Return res
  End Function

  Public Async Function GetMediaImportReportFilenames(stationId As Integer) As Task(Of ObjectResult(Of List(Of String))) Implements IMediaSr.GetMediaImportReportFilenames
    ' The method contains no other await, so this line is the only await in an otherwise
    ' synchronous body.
    Await Task.CompletedTask

    Dim remoteConnection As RemoteConnection = Nothing
    Try
      remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      remoteConnection.UpdateMessageReceivedDate()
    Catch ex As Exception
      DebugMethod($"No remote connection for Session Id {Context.ConnectionId}")
      Return New ObjectResult(Of List(Of String))(Nothing, GeneralResources.NotAuthenticatedText)
    End Try

    If stationId < 0 Then
      stationId = Max(remoteConnection.StationId, 0)
    End If

    Dim result As ObjectResult(Of List(Of String)) = Nothing
    Try
      ' Reports are searched in every subfolder of the ImportWizard folder under the database log
      ' location.
      Dim tempFullName = System.IO.Path.Combine(remoteConnection.MyriadDatabase.FileLocations.Logs, "ImportWizard")
      Dim filenames = IO.Directory.EnumerateFiles(tempFullName, "*.html", IO.SearchOption.AllDirectories)
      ' The Like wildcard selects one station's reports, e.g. for station 3 "Imported Media
      ' A_3_B.html" matches. Only bare file names are returned, newest first by last write time
      ' (UTC).
      Dim files = From s In filenames
                  Where IO.Path.GetFileName(s) Like $"Imported Media*_{stationId}_*.html"
                  Select fi = New IO.FileInfo(s)
                  Order By fi.LastWriteTimeUtc Descending
                  Select fi.Name
      result = New ObjectResult(Of List(Of String))(files.ToList)
    Catch ex As Exception
      ' On failure, such as the report folder not existing, the client gets an empty list together
      ' with the exception.
      result = New ObjectResult(Of List(Of String))(New List(Of String), ex)
    End Try

    Return result
  End Function

#End Region

End Class
