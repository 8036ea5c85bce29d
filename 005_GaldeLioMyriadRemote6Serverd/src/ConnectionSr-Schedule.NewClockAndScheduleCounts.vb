Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Schedule
Imports GaldeLio.MyriadDatabaseCore6.Schedule.Storage
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR
Imports System.IO

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

    ''' <summary>
    ''' Builds a new clock for a station and fills it from the given settings. A negative stationId
    ''' is replaced by the connection's selected station before the clock is created. The result
    ''' carries either the populated clock or the reason it failed.
    ''' </summary>
    Public Async Function GetNewClockWithSettings(stationId As Integer, settings As NewClockSettings) As Task(Of ObjectResult(Of Clock)) Implements IConnectionSr.GetNewClockWithSettings
        Const MethodName As String = NameOf(GetNewClockWithSettings)
        Dim Params As String = "stationId" & stationId
        Const LogMode As DebugMode = DebugMode.Function
        Dim ro As RemoteConnection
        Dim newClock As Clock
        ___BRDebug.EnterMethod2(LogMode, Params, MethodName)
        Try
            ro = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            ro.UpdateMessageReceivedDate()
            If stationId < 0 Then
                stationId = ro.StationId
            End If
            ' This permission is checked on the connection, not on the resolved station. The
            ' last-message time was already updated above, so a rejected call still counts as
            ' activity.
            If Not ro.CanRemoteManageSchedule Then
                Const SubMsg As String = "Does not have Manage Schedule feature"
                ___BRDebug.Append(SubMsg, LogMode)
                Return New ObjectResult(Of Clock)(Nothing, RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
            End If
            newClock = ro.MyriadDatabase.ScheduleStorage.GetNewClock(stationId)
            ' The clock is returned only when this outcome reports success. Otherwise the outcome
            ' itself goes back, which keeps its failure reason.
            Dim br = Await ro.MyriadDatabase.ScheduleStorage.PopulateClockWithSettingsAsync(newClock, settings)
            If Not CommonMethods.IsSuccess(br) Then
                Return New ObjectResult(Of Clock)(br)
            Else
                Return New ObjectResult(Of Clock)(newClock)
            End If
        Catch ex As Exception
            ' Any exception in the Try ends up here, whether from the connection lookup, the clock
            ' creation or the population, and is returned as a failed result.
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex)
            Return New ObjectResult(Of Clock)(ex)
        Finally
            ___BRDebug.ExitMethod2(LogMode)
        End Try
    End Function

    ''' <summary>
    ''' Returns the station's clock and station rule limits with how many of each are enabled. The
    ''' checks run in order: a station must be selected, then the user must be logged in, then the
    ''' database is read.
    ''' </summary>
    Public Async Function ReadScheduleCounts() As Task(Of ObjectResult(Of IScheduleSr.ScheduleCounts)) Implements IScheduleSr.ReadScheduleCounts
        Const LogMode As DebugMode = DebugMode.Function
        ___BRDebug.EnterMethod2(LogMode)
        Dim ro As RemoteConnection
        Dim returnData As IScheduleSr.ScheduleCounts
        Dim connection As RemoteConnection
        Try
            ro = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection = ro
            connection.UpdateMessageReceivedDate()
            If connection.StationId < 0 Then
                Dim ms = DatabaseResources.NoStationSelectedText
                ___BRDebug.Append(ms, LogMode)
                Return New ObjectResult(Of IScheduleSr.ScheduleCounts) With {.FailMessage = ms}
            End If
            ' Login needs both an open directory database and a user whose permission set is
            ' present. If either is missing, the caller gets the not-logged-in message.
            If connection.DirectoryDatabase Is Nothing OrElse connection.MyriadUser?.MyriadPermissions Is Nothing Then
                Const MsgInLog2 As String = "Not logged in"
                ___BRDebug.Append(MsgInLog2, LogMode)
                Return New ObjectResult(Of IScheduleSr.ScheduleCounts) With {.FailMessage = GeneralResources.NotLoggedInText}
            End If
            Try
                ' The maxima come from the connection itself, so they are filled even if both
                ' database reads below return Nothing.
                returnData = New IScheduleSr.ScheduleCounts With {.MaximumNumberOfClocks = ro.MaxClockCount, .MaximumNumberOfStationRules = ro.MaxStationRulesCount}
                Dim clocksResult = Await connection.MyriadDatabase.ScheduleStorage.ReadNumberEnabledScheduledElementsAsync(ScheduleElementTypeEnum.Clock, connection.StationId)
                ' A Nothing result leaves that count at its default instead of failing the whole
                ' call. The station rules count below works the same way.
                If clocksResult IsNot Nothing Then
                    returnData.NumberCurrentlyEnabledClocks = clocksResult.Result
                End If
                Dim stationRulesResult = Await connection.MyriadDatabase.ScheduleStorage.ReadNumberEnabledScheduledElementsAsync(ScheduleElementTypeEnum.StationRule, connection.StationId)
                If stationRulesResult IsNot Nothing Then
                    returnData.NumberCurrentlyEnabledStationRules = stationRulesResult.Result
                End If
                Return New ObjectResult(Of IScheduleSr.ScheduleCounts)(returnData)
            Catch ex As Exception
                ' This inner handler keeps database read failures apart from connection failures.
                ' Each has its own message, which is returned with the exception.
                Dim msg = ___BRDebug.ReportError(Nothing, "reading the information from the database", ex, True)
                Return New ObjectResult(Of IScheduleSr.ScheduleCounts)(msg, ex)
            End Try
        Catch ex As Exception
            Dim msg = ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True)
            Return New ObjectResult(Of IScheduleSr.ScheduleCounts)(msg, ex)
        Finally
            ___BRDebug.ExitMethod2(LogMode)
        End Try
    End Function

    ''' <summary>
    ''' Logs the read on the connection, then returns the clock's name. Any failure comes back as a
    ''' StringResult holding the exception.
    ''' </summary>
    Public Async Function ReadClockName(clockReference As Integer) As Task(Of StringResult) Implements IScheduleSr.ReadClockName
        Const MethodName As String = NameOf(ReadClockName)
        Dim Params As String = "clockReference" & clockReference
        Const LogMode As DebugMode = DebugMode.Function
        Dim ro As RemoteConnection
        Dim name As String
        ___BRDebug.EnterMethod2(LogMode, Params, MethodName)
        Try
            ro = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            ro.UpdateMessageReceivedDate()
            ro.AddToLog(String.Format(DatabaseResources.ReadingClock0Text, clockReference), GaldeLio.MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.Remote, GaldeLio.MyriadRemote6.Core.RemoteLogging.LoggingLevelEnum.Normal)
            name = ro.MyriadDatabase.ScheduleStorage.ReadClockName(clockReference, True)
            Return New StringResult(name)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex)
            Return New StringResult(Nothing, ex)
        Finally
            ___BRDebug.ExitMethod2(LogMode)
        End Try
    End Function

    ''' <summary>
    ''' Copies a credentials file from this session's staging folder to the location that the
    ''' station's AI voice link generator uses.
    ''' </summary>
    Public Async Function ImportGoogleVoiceCredentialsFromStagingArea(stationId As Integer, filename As String) As Task(Of BooleanResult) Implements IVoiceTracksSr.ImportGoogleVoiceCredentialsFromStagingArea
        Const MethodName As String = NameOf(ImportGoogleVoiceCredentialsFromStagingArea)
        Dim Params As String = "stationId" & stationId
        Const LogMode As DebugMode = DebugMode.Function
        Dim ro As RemoteConnection
        Dim stationSettings As StationSettings
        Dim sessionFolder As String
        Dim sessionPath As String
        Dim stagingFile As String
        Dim credentialsFile As String
        ___BRDebug.EnterMethod2(LogMode, Params, MethodName)
        Try
            ro = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            ro.UpdateMessageReceivedDate()
            ' The feature check uses the connection's selected station, before any substitution
            ' below. A non-negative stationId passed in is not what gets checked here.
            If Not Await DirectCast(ro.MyriadDatabase, MyriadDatabaseBase).IsStationFeatureEnabledAsync(ro.StationId, EnablerCodeFeaturesFlags.AiVoiceLink) Then
                Const SubMsg As String = "Does not have Schedule AI Voice Link feature"
                ___BRDebug.Append(SubMsg, LogMode)
                Return New BooleanResult With {.FailMessage = PlayoutStringResources.ThisStationIsNotEnabledForAIVoiceLinksText}
            End If
            If stationId < 0 Then
                stationId = ro.StationId
            End If
            stationSettings = ro.ServiceInstance.GetStationSettings(stationId)
            ' The staging subfolder is named after the session id with its urn:uuid: prefix
            ' removed.
            sessionFolder = ro.SessionId.Replace("urn:uuid:", "")
            sessionPath = Path.GetFullPath(Path.Combine(My.Application.RemoteEditServerSettings.StagingDirectory, sessionFolder))
            stagingFile = Path.GetFullPath(Path.Combine(sessionPath, filename))
            ' GetFullPath has already resolved any .. segments, so this prefix test passes only
            ' when the file sits inside the session folder. With session path C:\staging\abc, the
            ' filename ..\x.json resolves to C:\staging\x.json and fails against C:\staging\abc\.
            ' The added separator also stops a sibling folder such as C:\staging\abc2 from
            ' matching. The comparison ignores case.
            If Not stagingFile.StartsWith(sessionPath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) OrElse Not ___BRGeneral.CheckFileExists(stagingFile) Then
                Return New BooleanResult With {.FailMessage = PlayoutStringResources.CredentialsFileNotFoundInStagingAreaText}
            End If
            ' The generator supplies the target filename, built from the station's attributes id
            ' and its AI voice link settings.
            credentialsFile = New GoogleAiVoiceLinkGenerator(ro.MyriadDatabase, ro.MyriadDatabase.GetStationAttributesId(stationId), stationSettings.AiVoiceLink).GetCredentialsFilename()
            Try
                ' Passing True overwrites any credentials file already at the target.
                File.Copy(stagingFile, credentialsFile, True)
                Return BooleanResult.TrueResult()
            Catch copyEx As Exception
                ' A copy failure is reported with the target filename and returned with its
                ' exception, so it never reaches the outer connection handler.
                Return New BooleanResult(___BRDebug.ReportError(String.Format(PlayoutStringResources.SavingTheGoogleCredentialsIntoValueText, credentialsFile), copyEx, True), copyEx)
            End Try
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True)
            Return New BooleanResult(ex)
        Finally
            ___BRDebug.ExitMethod2(LogMode)
        End Try
    End Function

End Class
