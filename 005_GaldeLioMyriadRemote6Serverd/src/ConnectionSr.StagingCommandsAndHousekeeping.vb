' Serves SignalR clients with per-session staging folder operations, the command catalogue from
' ProcessorBase, station housekeeping, storage usage and importer group replacement tags. Most
' public methods first find the caller's RemoteConnection from the hub context's connection id and
' stamp its last-message time. Outcomes, including exceptions, come back wrapped in BooleanResult,
' StringResult or ObjectResult rather than thrown. Both staging methods build the folder path the
' same way, from the configured StagingDirectory plus the session id without its "urn:uuid:"
' prefix. Housekeeping and storage queries apply the same gate, in the same order: station, remote
' administration, directory login, then permissions.
Imports System.Data.SqlClient
Imports System.IO
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.CoreClasses
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.CoreClasses
Imports GaldeLio.MyriadDatabaseCore6.Db
Imports GaldeLio.MyriadDatabaseCore6.Db.General
Imports GaldeLio.MyriadDatabaseCore6.Db.Security
Imports GaldeLio.MyriadDatabaseCore6.ImporterGroups
Imports GaldeLio.MyriadDatabaseCore6.Nrcs
Imports GaldeLio.MyriadDatabaseCore6.Nrcs.Wwd
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Connections.Sockets
Imports GaldeLio.MyriadPlayoutCore6.Connections.USB
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadRemote6.Serverd.Connections.Api
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Hubs
Imports Microsoft.Owin

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IConnectionSr
    Implements ISecuritySr
    Implements ISessionSr
    Implements IStationSr
    Implements ICredentialsSr
    Implements IDatabaseSr
    Implements INewsSr
    Implements INewsSr6
    Implements ITasksSr
    Implements IFavouritesSr
    Implements IPlayHistorySr
    Implements ILogSr
    Implements IMediaSr
    Implements IScheduleSr
    Implements IImporterGroupsSr
    Implements IVoiceTracksSr
    Implements MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager
    Implements IReportsSr
    Implements IAnalysisSr
    Implements IDirectorySr
    Implements IOcpSr

#Region "IConnection"

    ''' <summary>
    ''' Deletes the file with the specified name from the session's Listener Uploads Staging folder and returns true for success or false for failure or, if it fails, throws the error
    ''' </summary>
    ''' <param name="filename"></param>
    ''' <returns></returns>
    Public Function DeleteFileFromStaging(filename As String) As BooleanResult Implements IConnectionSr.DeleteFileFromStaging
        ' The outer Try covers the connection lookup and path building. The inner Try isolates the
        ' delete itself, so a delete failure is written to the connection's own log instead of
        ' being reported as a missing connection.
        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            With connection
                .UpdateMessageReceivedDate()
                ' Strips the URN prefix to get the folder name, e.g. "urn:uuid:1234" becomes
                ' "1234". It must match the derivation in GetAllFilesInfoInStaging so both methods
                ' address the same folder.
                Dim sessionId As String = .SessionId.Replace("urn:uuid:", "")
                ' Path.GetFileName keeps only the last path segment of the client's name, so
                ' "sub\song.mp3" targets "song.mp3" directly inside the session folder.
                Dim filePath As String = Path.Combine(My.Application.RemoteEditServerSettings.StagingDirectory, sessionId, Path.GetFileName(filename))
                ' A missing file is an ordinary failure result carrying the not-found text, not an
                ' exception.
                If Not CheckFileExists(filePath) Then
                    Return New BooleanResult(False, GeneralResources.FileNotFoundText)
                Else
                    Try
                        DFSDelete(filePath)
                        ' The log records the name as the client sent it, not the trimmed file
                        ' name used for the path.
                        connection.AddToLog(String.Format(PlayoutStringResources.DeleteStagedFileValueText, filename))
                        Return New BooleanResult(True)
                    Catch ex As Exception
                        connection.AddToLog(String.Format(PlayoutStringResources.DeleteStagedFileValueFailedText, filename, ex.ToString))
                        Return New BooleanResult(False, ex)
                    End Try
                End If
            End With
        Catch ex As Exception
            ' Any exception outside the inner delete, including one raised by the lookup, the date
            ' update or the settings access, is reported with the couldn't-find-connection text.
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New BooleanResult(False, ex)
        End Try
    End Function

    ''' <summary>
    ''' Gets details of the files in the session's Listener Uploads Staging folder
    ''' </summary>
    ''' <returns></returns>
    Public Function GetAllFilesInfoInStaging() As ObjectResult(Of List(Of IConnectionSr.StagedFileInfo)) Implements IConnectionSr.GetAllFilesInfoInStaging
        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            With connection
                .UpdateMessageReceivedDate()
                ' Same prefix stripping as DeleteFileFromStaging, so the listed files are the ones
                ' that method can delete.
                Dim sessionId As String = .SessionId.Replace("urn:uuid:", "")
                Dim stagingFolderPath As String = Path.Combine(My.Application.RemoteEditServerSettings.StagingDirectory, sessionId)
                ' Only a Success check leads to listing. Every other directory check outcome falls
                ' to Case Else, which returns an ObjectResult built with neither data nor an
                ' error.
                Select Case CheckDirectoryIsValid(stagingFolderPath)
                    Case CheckDirectoryResultsEnum.Success
                        Try
                            Dim fileList As List(Of String) = IO.Directory.GetFiles(stagingFolderPath).ToList()
                            ' Each entry holds the bare file name and its length converted to
                            ' ULong. If GetFileLength returns a value CULng cannot convert, CULng
                            ' throws and the inner Catch handles it.
                            Dim stagedFilesInfo As List(Of IConnectionSr.StagedFileInfo) = fileList.Select(Function(f) New IConnectionSr.StagedFileInfo With {.Filename = System.IO.Path.GetFileName(f), .Size = CULng(GetFileLength(f))}).ToList()
                            Return New ObjectResult(Of List(Of IConnectionSr.StagedFileInfo))(stagedFilesInfo)
                        Catch ex As Exception
                            ' Listing failures use the two-argument ReportError and return the
                            ' exception, keeping them separate from connection lookup failures.
                            ReportError("failed to list staged files", ex)
                            Return New ObjectResult(Of List(Of IConnectionSr.StagedFileInfo))(ex)
                        End Try
                    Case Else
                        Return New ObjectResult(Of List(Of IConnectionSr.StagedFileInfo))
                End Select
            End With
        Catch ex As Exception
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of List(Of IConnectionSr.StagedFileInfo))(ex)
        End Try
    End Function

    ''' <summary>
    ''' Gets the list of commands that can be used by clients
    ''' </summary>
    ''' <returns></returns>
    Public Overloads Function GetAllCommands() As ObjectResult(Of List(Of CommandDetailsStructure)) Implements IConnectionSr.GetAllCommands
        ' The command list comes from shared ProcessorBase data. The connection is looked up only
        ' to mark the session active, and a failure there returns the exception instead of the
        ' list.
        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()
            Return New ObjectResult(Of List(Of CommandDetailsStructure))(ProcessorBase.GetAllCommands())
        Catch ex As Exception
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of List(Of CommandDetailsStructure))(ex)
        End Try
    End Function

    ''' <summary>
    ''' Gets the Command Examples
    ''' </summary>
    ''' <returns></returns>
    Public Function GetAllCommandExamples() As ObjectResult(Of List(Of CommandExampleStructure)) Implements IConnectionSr.GetAllCommandExamples
        ' Same pattern as GetAllCommands, returning ProcessorBase's example set.
        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()
            Return New ObjectResult(Of List(Of CommandExampleStructure))(ProcessorBase.GetAllCommandExamples())
        Catch ex As Exception
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of List(Of CommandExampleStructure))(ex)
        End Try
    End Function

    ''' <summary>
    ''' Gets the Command Language Strings
    ''' </summary>
    ''' <returns></returns>
    Public Function GetAllCommandLanguageStrings() As ObjectResult(Of List(Of CommandLanguageStructure)) Implements IConnectionSr.GetAllCommandLanguageStrings
        ' Same pattern, returning ProcessorBase's language strings.
        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()
            Return New ObjectResult(Of List(Of CommandLanguageStructure))(ProcessorBase.GetAllCommandLanguageStrings())
        Catch ex As Exception
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of List(Of CommandLanguageStructure))(ex)
        End Try
    End Function

    ''' <summary>
    ''' Gets a prebuilt text string for commands, which can be sent back to the user over the socket connection, or sent to the user's client UI.
    ''' </summary>
    ''' <returns></returns>
    Function GetAvailableCommandsText() As StringResult Implements IConnectionSr.GetAvailableCommandsText
        ' Plain-text rendering of the command list. Errors come back as a StringResult with a
        ' Nothing value plus the exception.
        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()
            Return New StringResult(ProcessorBase.GetAvailableCommandsText)
        Catch ex As Exception
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New StringResult(Nothing, ex)
        End Try
    End Function

    ''' <summary>
    ''' Gets a prebuilt text string for commands in Html format, which can be sent back to the user anywhere.
    ''' </summary>
    ''' <returns></returns>
    Function GetAvailableCommandsHtml() As StringResult Implements IConnectionSr.GetAvailableCommandsHtml
        ' HTML rendering of the same command list, with the same error handling as the text
        ' version.
        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()
            Return New StringResult(ProcessorBase.GetAvailableCommandsHtml)
        Catch ex As Exception
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New StringResult(Nothing, ex)
        End Try
    End Function

    ''' <summary>
    ''' Runs the housekeeping task on current station
    ''' </summary>
    ''' <returns></returns>
    Public Function RunHousekeeping() As BooleanResult Implements IConnectionSr.RunHousekeeping
        ' The checks run in a fixed order and the first failing one returns its message. A caller
        ' with no station selected therefore gets that message before any login or permission
        ' message.
        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)

            connection.UpdateMessageReceivedDate()
            ' A negative StationId means no station is selected.
            If connection.StationId < 0 Then
                Return New BooleanResult(False, My.Resources.DatabaseResources.NoStationSelectedText)
            ElseIf Not connection.CanRemoteAdminister Then
                Return New BooleanResult(False, My.Resources.RESStringResources.StationNotEnabledForRemoteAdministrationText)
            ElseIf connection.DirectoryDatabase Is Nothing OrElse CType(connection.MyriadUser, Directory6.Contact)?.DirectoryPermissions Is Nothing Then
                Return New BooleanResult(False, GeneralResources.NotLoggedInText)
            ElseIf Not connection.MyriadUser.MyriadPermissions.General.CanEditApplicationSettings AndAlso
                Not connection.MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
                Return New BooleanResult(False, PlayoutStringResources.DontHaveCorrectPermissionsToEditAppOrDatabaseSettingsCannotRunHousekeepingText)

            End If
            ' The start is logged before the tasks are launched, so the log shows the attempt even
            ' if starting fails.
            connection.AddToLog(PlayoutStringResources.RunningHouseKeepingText)
            ' Task.Run returns at once and the task is not awaited, so this method reports only
            ' that housekeeping started. StationId and UserName are read inside the lambda when
            ' the task actually runs.
            Dim success = Task.Run(Function() MyriadDbHouseKeeping(connection.StationId, connection.UserName)) 'Takes a long time so to prevent an API timeout running in a task
            If success Is Nothing Then Return New BooleanResult() With {.FailMessage = PlayoutStringResources.FailedToStartMyriadDatabaseHousekeepingText}
            'Run the RES Database housekeeping as a task too - communication of the result is via SignalR
            Dim otherSuccess = Task.Run(Function() RESDbHouseKeeping(connection.StationId))
            If otherSuccess Is Nothing Then Return New BooleanResult() With {.FailMessage = PlayoutStringResources.FailedToStartSecurityDatabaseHousekeepingText}
            ' True means both tasks were launched; completion and results are not known at this
            ' point.
            Return BooleanResult.TrueResult()
        Catch ex As Exception
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
            ' Failures are returned through the exception-only BooleanResult constructor.
            Return New BooleanResult(ex)
        End Try
    End Function

    ''' <summary>
    ''' Applies the same four-step gate as RunHousekeeping, then asks a fresh ApplicationController
    ''' for storage usage synchronously, returning its StorageResults or a message explaining the
    ''' refusal.
    ''' </summary>
    Public Function GetStorageInfo() As ObjectResult(Of IConnectionSr.StorageResults) Implements IConnectionSr.GetStorageInfo
        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            ' The variable is assigned only in the Else branch. Every other branch returns early,
            ' so at the final Return it always holds the controller's result.
            Dim results As IConnectionSr.StorageResults
            If connection.StationId < 0 Then
                Return New ObjectResult(Of IConnectionSr.StorageResults)(Nothing, DatabaseResources.NoStationSelectedText)
            ElseIf Not connection.CanRemoteAdminister Then
                Return New ObjectResult(Of IConnectionSr.StorageResults)(Nothing, My.Resources.RESStringResources.StationNotEnabledForRemoteAdministrationText)
            ElseIf connection.DirectoryDatabase Is Nothing OrElse CType(connection.MyriadUser, Directory6.Contact)?.DirectoryPermissions Is Nothing Then
                Return New ObjectResult(Of IConnectionSr.StorageResults)(Nothing, GeneralResources.NotLoggedInText)
            ElseIf Not connection.MyriadUser.MyriadPermissions.General.CanEditApplicationSettings AndAlso
                Not connection.MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
                Return New ObjectResult(Of IConnectionSr.StorageResults)(Nothing, PlayoutStringResources.DontHaveCorrectPermissionsToEditAppOrDatabaseSettingsCannotSeeCurrentStorageUsageText)
            Else
                results = New ApplicationController().GetStorageInfo()
            End If
            Return New ObjectResult(Of IConnectionSr.StorageResults)(results)
        Catch ex As Exception
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of IConnectionSr.StorageResults)(ex)
        End Try
    End Function

    ''' <summary>
    ''' Depth-first search that returns the first category whose Reference matches, checking each
    ''' category before descending into its subcategories and only then moving to the next sibling.
    ''' For example, with A(1) containing B(5), followed by C(5), searching for 5 returns B. A
    ''' Nothing collection or no match returns Nothing.
    ''' </summary>
    Private Function FindCategoryByReference(reference As Integer, categories As IEnumerable(Of Directory6.Category)) As Directory6.Category
        If categories Is Nothing Then Return Nothing
        For Each category In categories
            If category.Reference = reference Then Return category
            ' A Nothing child list makes ?.Any yield Nothing, which If treats as False, so leaf
            ' categories are not searched further.
            If category.Categories?.Any Then
                Dim foundCat = FindCategoryByReference(reference, category.Categories)
                ' A Nothing result from a branch is not returned, so the loop goes on to the
                ' remaining siblings.
                If foundCat IsNot Nothing Then Return foundCat
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike the other methods here, this does no connection lookup, no date stamp and no Try, so
    ''' an exception from GetImporterGroupStringReplacements propagates out of the hub method.
    ''' </summary>
    Public Function GetImporterGroupStringReplacementTags() As ObjectResult(Of List(Of HeaderWithReference)) Implements IConnectionSr.GetImporterGroupStringReplacementTags
        Dim headers = ImporterGroups.GroupSettings.GetImporterGroupStringReplacements()
        Return New ObjectResult(Of List(Of HeaderWithReference))(headers)
    End Function

#End Region

End Class
