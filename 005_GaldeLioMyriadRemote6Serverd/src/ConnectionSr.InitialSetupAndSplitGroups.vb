Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports DatabaseResources = GaldeLio.MyriadRemote6.Serverd.My.Resources.DatabaseResources
Imports RemoteResources = GaldeLio.MyriadRemote6.Serverd.My.Resources.RemoteResources
Imports GeneralResources = GaldeLio.MyriadRemote6.Serverd.My.Resources.GeneralResources
Imports PlayoutStringResources = GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources
Imports RESStringResources = GaldeLio.MyriadRemote6.Serverd.My.Resources.RESStringResources

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IVoiceTracksSr
    Implements ICredentialsSr
    Implements IDatabaseSr
    Implements IFavouritesSr
    Implements INewsSr
    Implements INewsSr6
    Implements IOcpSr
    Implements IPlayHistorySr
    Implements IPlayoutManager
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

#Region "IDatabaseSr implementation"
    ''' <summary>
    ''' Serves remote clients' SignalR hub calls that run a database's initial setup and read or
    ''' write a station's split groups. Each call finds the caller's RemoteConnection from the hub
    ''' context's connection id and refreshes its last-message date. The setup and write calls then
    ''' check the connection's feature flags and the logged-in user's general permissions before
    ''' handing the work to the connection's MyriadDatabase. All three methods catch exceptions and
    ''' turn them into failed result objects, so errors reach the client as results. Their Finally
    ''' blocks write the verbose exit trace on every return path inside the Try.
    ''' </summary>
    Async Function RunInitialDatabaseSetup(params As InitialDatabaseSetupParams) As Task(Of BooleanResult) Implements IDatabaseSr.RunInitialDatabaseSetup
        ___BRDebug.EnterMethod2(DebugMode.Verbose, $"params: {If(params IsNot Nothing, params.ToString, "null")}", "RunInitialDatabaseSetup", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Database.vb", 130)
        ' A missing params object is rejected before any connection lookup, so this branch writes
        ' its own exit trace because the Finally below has not been entered yet.
        If params Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "No params", "RunInitialDatabaseSetup", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Database.vb", 133)
            Return New BooleanResult With {.FailMessage = DatabaseResources.NoParametersWereSuppliedText}
        End If

        Try
            Dim connection As RemoteConnection
            ' If the lookup throws or yields Nothing, the next line's exception is caught below
            ' and returned as a failed BooleanResult.
            connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            ' Checks run in a fixed order: remote administration enabled, user logged in with
            ' general permissions, CanEditDatabaseSettings, then an open database. The first that
            ' fails decides the message, and only the administration rejection is written to the
            ' connection log.
            If Not connection.CanRemoteAdminister Then
                connection.AddToLog(RemoteResources.RejectedRunningInitialDatabaseSetupRemoteAdministrationNotEnabledText, AppLogItemStruct.SourceTypeEnum.Database, RemoteLogging.LoggingLevelEnum.Low)
                Return New BooleanResult(False, RemoteResources.RemoteAdminFeaturesNotEnabledErrorText)
            End If

            ' The null-conditional chain turns a missing user, permission set or general
            ' permissions into a "not logged in" reply instead of an exception.
            If connection.MyriadUser?.MyriadPermissions?.General Is Nothing Then Return New BooleanResult With {.FailMessage = GeneralResources.NotLoggedInText}

            If Not connection.MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
                ___BRDebug.Append("Doesn't have CanEditDatabaseSettings", DebugMode.Verbose, DebugIndent.None)
                Return New BooleanResult(False, DatabaseResources.YouDontHaveCorrectPermissionsToEditDatabaseSettingsText)
            End If
            If connection.MyriadDatabase Is Nothing Then Return New BooleanResult With {.FailMessage = DatabaseResources.NoDatabaseCurrentlyOpenText}

            ' Setup is refused once the media wall holds any item: a count of 1 returns the
            ' "already media items" failure, while 0 lets setup go ahead. A failed count is passed
            ' straight back as the result.
            Dim result As IntegerResult
            result = Await connection.MyriadDatabase.Media.ReadNumberOfMediaItemsAsync
            If result.FailOrExceptionMessage > "" Then Return New BooleanResult(result)
            If result?.Result > 0 Then
                Return New BooleanResult(False, DatabaseResources.InitialDatabaseSetupCannotRunThereAreAlreadyMediaItemsOnMediawallText)
            End If

            'put staging directory in front of categories filename
            If params.ImportCategoriesDatabaseFilename > "" Then
                Dim sessionId As String
                sessionId = connection.SessionId.Replace("urn:uuid:", "")
                Dim sessionDirectory As String
                sessionDirectory = IO.Path.Combine(My.Application.RemoteEditServerSettings.StagingDirectory, sessionId)
                Dim categoriesFilename As String
                categoriesFilename = IO.Path.Combine(sessionDirectory, params.ImportCategoriesDatabaseFilename)

                ' Both paths are normalised with GetFullPath, and the file must start with the
                ' session directory plus a trailing separator. This rejects names that resolve
                ' elsewhere, such as "..\other\cats.db" or an absolute path, which Path.Combine
                ' would take as is. The trailing separator stops a sibling directory like "abc2"
                ' matching "abc", and case is ignored.
                Dim fullSessionDirectory As String
                fullSessionDirectory = IO.Path.GetFullPath(sessionDirectory).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
                If Not IO.Path.GetFullPath(categoriesFilename).StartsWith(fullSessionDirectory, StringComparison.OrdinalIgnoreCase) Then
                    Return New BooleanResult(False, "The categories database filename is not valid.")
                End If

                ' The full path replaces the client's value on the same params object that
                ' RunInitialDatabaseSetupAsync receives.
                params.ImportCategoriesDatabaseFilename = categoriesFilename
            End If

            Dim callResult As BooleanResult
            callResult = Await connection.MyriadDatabase.RunInitialDatabaseSetupAsync(params)

            ' Only a successful setup is logged; a Nothing or False result leaves the log
            ' untouched and is returned unchanged.
            If callResult?.Result Then connection.AddToLog(DatabaseResources.RanInitialDatabaseSetupText, AppLogItemStruct.SourceTypeEnum.Database, RemoteLogging.LoggingLevelEnum.Low)

            ___BRDebug.Append2(___BRDebug.DebugMode, $"Result {callResult?.ToString}")

            Return callResult
        Catch ex As Exception
            ' Any exception in the Try, not only a failed connection lookup, is reported with this
            ' text and returned as a failed result built from the exception.
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New BooleanResult(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "", "RunInitialDatabaseSetup", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Database.vb", 182)
        End Try
    End Function

#End Region

#Region "Split groups"
    ''' <summary>
    ''' Reads a station's split groups with no feature or permission check beyond the session
    ''' lookup. A negative stationId means the connection's own station, so -1 reads
    ''' connection.StationId.
    ''' </summary>
    Async Function ReadSplitGroups(stationId As Integer) As Task(Of ObjectResult(Of List(Of MyriadCore6.Splits.SplitGroup)))
        ___BRDebug.EnterMethod2(DebugMode.Verbose, "", "ReadSplitGroups", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr.vb", 1975)
        Try
            Dim connection As RemoteConnection
            connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With connection
                .UpdateMessageReceivedDate()

                If stationId < 0 Then stationId = connection.StationId

                Dim result As List(Of MyriadCore6.Splits.SplitGroup)
                result = Await .MyriadDatabase.ReadSplitGroupsAsync(stationId, True)

                ' Only whether the database returned a list is traced, not its contents.
                ___BRDebug.Append2(___BRDebug.DebugMode, $"Result: {(result IsNot Nothing).ToString}")

                Return New ObjectResult(Of List(Of MyriadCore6.Splits.SplitGroup))(result)
            End With
        Catch ex As Exception
            ' As in the other methods, any failure, including a missing database on the
            ' connection, comes back here as a failed ObjectResult built from the exception.
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of List(Of MyriadCore6.Splits.SplitGroup))(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "", "ReadSplitGroups", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr.vb", 1996)
        End Try
    End Function
    ''' <summary>
    ''' Writes a station's split groups, again taking a negative stationId as the connection's
    ''' station. It requires remote media editing to be enabled, a logged-in user and
    ''' CanEditStationAttributes, checked in that order. Only the media-editing rejection is logged,
    ''' at Medium level.
    ''' </summary>
    Async Function WriteSplitGroups(stationId As Integer, items As List(Of MyriadCore6.Splits.SplitGroup), replaceAllExisting As Boolean) As Task(Of BooleanResult)
        ___BRDebug.EnterMethod2(DebugMode.Verbose, "", "WriteSplitGroups", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr.vb", 2003)
        ' A Nothing list is refused before the session is looked up. An empty list is not refused
        ' here and goes on to the database call.
        If items Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "No split groups", "WriteSplitGroups", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr.vb", 2006)
            Return New BooleanResult(False, PlayoutStringResources.NoSplitGroupsSuppliedText)
        End If

        Try
            Dim connection As RemoteConnection
            connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With connection
                .UpdateMessageReceivedDate()

                If stationId < 0 Then stationId = connection.StationId

                If Not .CanRemoteEditMedia Then
                    .AddToLog(PlayoutStringResources.RejectedWriteSplitGroupsMediaEditingNotEnabledForStationText, AppLogItemStruct.SourceTypeEnum.Database, RemoteLogging.LoggingLevelEnum.Medium)
                    Return New BooleanResult(False, DatabaseResources.RemoteEditingFeaturesAreNotEnabledForThisStationText)
                End If

                If .MyriadUser?.MyriadPermissions?.General Is Nothing Then
                    ___BRDebug.Append("Not logged in", DebugMode.Verbose, DebugIndent.None)
                    Return New BooleanResult(False, GeneralResources.NotLoggedInText)
                End If

                If Not .MyriadUser.MyriadPermissions.General.CanEditStationAttributes Then
                    ___BRDebug.Append("Doesn't have CanEditStationAttributes permissions", DebugMode.Verbose, DebugIndent.None)
                    Return New BooleanResult(False, PlayoutStringResources.DontHaveCorrectPermissionsEditStationAttributesText)
                End If

                ' The attempt is logged before the write, so the entry appears even when the write
                ' then returns False or throws.
                .AddToLog(PlayoutStringResources.WritingSplitGroupsText, AppLogItemStruct.SourceTypeEnum.Database, RemoteLogging.LoggingLevelEnum.Low)
            End With

            Dim result As Boolean
            ' replaceAllExisting is passed through unchanged, and the database's Boolean answer is
            ' wrapped directly as the call's result.
            result = Await connection.MyriadDatabase.WriteSplitGroupsAsync(stationId, items, replaceAllExisting, True)

            Return New BooleanResult(result)
        Catch ex As Exception
            ' Exceptions from the lookup, the checks or the write all end here and return a failed
            ' BooleanResult built from the exception.
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "", "WriteSplitGroups", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr.vb", 2048)
        End Try
    End Function

#End Region

End Class
