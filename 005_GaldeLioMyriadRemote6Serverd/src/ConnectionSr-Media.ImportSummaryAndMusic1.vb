' Builds a preview summary of a media import for a file the caller has already placed in a staging
' folder of its own. The hub method finds the caller's remote connection from the SignalR
' connection id and keeps the file path inside that session's folder. It then sets up a
' MediaImporter from the client's settings. A Music1 database file (.m1) is read through
' LoadMusic1DatabaseAsync, and any other file is given straight to the importer. Every outcome,
' including failure, is returned as an ObjectResult, with errors carried as message text rather
' than thrown.
Imports System.IO
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.MediaImportWizard
Imports GaldeLio.MyriadDatabaseCore6.Music1Database
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports Microsoft.AspNet.SignalR
Imports Newtonsoft.Json

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

    Public Async Function GetImportItemsSummary(stationId As Integer, filename As String, settings As RemoteMediaImporterSettings) As Task(Of ObjectResult(Of MediaImportSummary)) Implements IMediaSr.GetImportItemsSummary

        Const THISPROCEDURENAME = NameOf(GetImportItemsSummary)
        BRDebug.EnterMethod()
        ' Declared outside both Try blocks so the outer Catch can log through it; by the time the
        ' second Try runs it has been assigned.
        Dim remote As RemoteConnection = Nothing

        ' If the session lookup throws, the call is answered as not authenticated and nothing else
        ' runs.
        Try
            remote = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            remote.UpdateMessageReceivedDate()
        Catch ex As Exception
            BRDebug.ExitMethod($"No remote connection for Session Id {Me.Context.ConnectionId}")
            Return New ObjectResult(Of MediaImportSummary)(Nothing, GeneralResources.NotAuthenticatedText)
        End Try

        Try

            ' Each session gets its own folder, e.g. root D:\Staging and session abc give
            ' D:\Staging\abc.
            Dim stagingDirectory As String = Path.Combine(My.Application.RemoteEditServerSettings.StagingDirectory, remote.SessionId)

            If Not Directory.Exists(stagingDirectory) Then
                Directory.CreateDirectory(stagingDirectory)
            End If

            ' GetFullPath resolves any ".." segments in the client name, so the prefix check below
            ' compares real locations.
            filename = Path.GetFullPath(Path.Combine(stagingDirectory, filename))

            ' The trailing separator stops a sibling folder from passing the check, e.g.
            ' D:\Staging\abc2\x.mp3 does not start with D:\Staging\abc\.
            Dim stagingRoot As String = Path.GetFullPath(stagingDirectory).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar

            ' A path that escapes the staging folder gets the same "file not found" reply as a
            ' missing file.
            If Not filename.StartsWith(stagingRoot, StringComparison.OrdinalIgnoreCase) Then
                Return New ObjectResult(Of MediaImportSummary)(Nothing, GeneralResources.FileNotFoundText)
            End If

            If Not File.Exists(filename) Then
                Return New ObjectResult(Of MediaImportSummary)(Nothing, GeneralResources.FileNotFoundText)
            End If

            Dim stationInfo As StationInfo = remote.MyriadDatabase.GetStationInfo(stationId)

            Dim importer As MediaImporter = New MediaImporter(remote.MyriadDatabase, My.Application.SharedSettings.ProfileName, stationInfo, remote.MyriadDatabase.CurrentUser, settings.UpdateExistingMediaItemsMode)

            ' The importer is initialised before any of the client settings are copied onto it.
            Await importer.InitialiseAsync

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

            Dim serialised = Newtonsoft.Json.JsonConvert.SerializeObject(settings)

            Try
                IO.File.WriteAllText("C:\DebugFiles\settings.json", serialised)
            Catch ex As Exception

            End Try

            ' The extension test ignores case, so ".M1" also takes the Music1 route.
            If filename.EndsWith(".m1", StringComparison.InvariantCultureIgnoreCase) Then
                ' Both songs and links are requested from the Music1 file.
                Dim items = Await LoadMusic1DatabaseAsync(True, True, filename)
                importer.SetItems(items)
            Else
                Await importer.AddFilesAsync({filename})
            End If

            ' The summary is built and then read back, and both steps are capped at
            ' settings.MaxPreviewItems.
            Await importer.CreateSummaryAsync(MediaImporter.CreateSummaryEnum.FilesItemsAndCategories, maxPreviewItems:=settings.MaxPreviewItems)

            Dim summary As MediaImportSummary = importer.GetSummary(settings.MaxPreviewItems)


            Dim r2 = JsonConvert.SerializeObject(summary)

            Try
                IO.File.WriteAllText("C:\DebugFiles\summary.json", r2)
            Catch ex As Exception

            End Try

            Return New ObjectResult(Of MediaImportSummary)(summary)

        Catch ex As Exception
            BRDebug.AppendException(ex)
            remote.AddToLog(String.Format(GeneralResources.CreatingImportSummaryForFailedColonText, ex.Message), AppLogItemStruct.SourceTypeEnum.Internal, RemoteLogging.LoggingLevelEnum.Basic)
            ' The HResult is shown as eight hex digits, e.g. -2147024894 becomes 80070002.
            Return New ObjectResult(Of MediaImportSummary)(Nothing, String.Format(PlayoutStringResources.CreatingImportSummaryFailedErrorHexCodeText, ex.GetType.Name, ex.HResult.ToString("X8")))
        Finally
            BRDebug.ExitMethod()

        End Try

    End Function

    ''' <summary>
    ''' Turns the two flags into a list of Music1 item types and reads only those types from the
    ''' given database file.
    ''' </summary>
    Private Async Function LoadMusic1DatabaseAsync(importSongs As Boolean, importLinks As Boolean, filename As String) As Task(Of List(Of MediaImportItem))

        Dim music1 = New Music1Database(False)

        music1.OriginalDatabaseFile = filename
        music1.EnumMSAccessProviders()

        Dim itemTypes As List(Of M1TypeEnum) = New List(Of M1TypeEnum)

        If importSongs Then
            itemTypes.Add(M1TypeEnum.TypeSong)
        End If

        If importLinks Then
            itemTypes.Add(M1TypeEnum.TypeLink)
        End If

        Return Await music1.ReadMediaAsync(itemTypes.ToArray())

    End Function

End Class
