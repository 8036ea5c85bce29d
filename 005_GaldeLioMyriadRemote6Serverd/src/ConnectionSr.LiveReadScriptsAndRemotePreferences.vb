' Remote-client hub calls that expose a station's logo image, live-read scripts, per-session
' remote preferences, split group ranges, metrics events and spoken-time text. Most methods follow
' the same path: find the session object for the calling SignalR connection, stamp its
' last-message time, then delegate to that session's database, preference store or time-as-words
' provider. Results are wrapped in result objects, and exceptions are caught and returned to the
' client as failed results instead of being thrown. Write and delete calls first check a
' station-level remote feature flag and then a user permission before touching data. The longer
' methods bracket their work with D.EnterMethod and D.ExitMethod for tracing.
Imports System.Linq
Imports System.Security.Principal
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.Common6.ProgressReporter
Imports GaldeLio.Common6.TimeSpanHelper
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Playlists
Imports GaldeLio.MyriadCore6.Splits
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6.LineupItemTypes
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.RundownItemType
Imports GaldeLio.MyriadPlayoutCore6.RundownItemType.MediaRundownItemType
Imports GaldeLio.MyriadPlayoutCore6.RundownItemType.SecondaryRundownItemType
Imports GaldeLio.MyriadPlayoutCore6.StationTypes
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.SmoothStream6
Imports Newtonsoft.Json

Imports A = GaldeLio.Common6.ProgressReporter.Reporting
Imports N = GaldeLio.Common6.ThreadHelper.AppThread.Notifier
Imports Q = GaldeLio.MyriadPlayoutCore6.SearchProvider
Imports R = GaldeLio.Common6.BooleanResult
Imports R1 = GaldeLio.Common6.StringResult
Imports R2 = GaldeLio.Common6.ObjectResult(Of System.DateTime)
Imports R3 = GaldeLio.Common6.ObjectResult(Of System.Windows.Point)
Imports R4 = GaldeLio.Common6.ListResult(Of String)
Imports R5 = GaldeLio.Common6.Int32Result
Imports ST = GaldeLio.MyriadCore6.StationEnvironments
Imports VT = GaldeLio.MyriadPlayoutCore6.RundownItemType.VoiceTrackMediaRundownItemType
Imports VTS = GaldeLio.MyriadPlayoutCore6.RundownItemType.MediaRundownItemType.VoiceTrackMediaRundownItemType.VoiceTrackStatus
Imports I = GaldeLio.MyriadPlayoutCore6.BoundaryState.InUse
Imports SC = GaldeLio.MyriadRemote6.Core.MediaStatusEvents.SystemVariableChangeEvent
Imports X = GaldeLio.MyriadRemote6.Core.Providers.HistorySearchProvider.HistorySearchResultItem
Imports Y = GaldeLio.Common6.ObjectResult(Of GaldeLio.MyriadRemote6.Core.ReportsSr.Report)
Imports NR = GaldeLio.MyriadRemote6.Core.News.NewsResults
Imports DR = GaldeLio.MyriadRemote6.Core.News.DatabaseResults
Imports FMR = GaldeLio.MyriadRemote6.Core.Providers.FileMediaSearchProvider.FileMediaResult
Imports FL = GaldeLio.MyriadRemote6.Core.Favourites.FavouritesList
Imports FK = GaldeLio.MyriadRemote6.Core.Favourites.Key
Imports FI = GaldeLio.MyriadRemote6.Core.Favourites.FavouritesItem
Imports FDPMR = GaldeLio.MyriadCore6.FileDb.FileDatabase.PeriodMediaResult
Imports C = GaldeLio.Common6.ConnectionResultCode

Imports RR = GaldeLio.MyriadRemote6.Serverd.My.Resources.RemoteResources
Imports TAC = GaldeLio.MyriadRemote6.Core.MyriadTasks.TaskActionsCollection
Imports ARP = GaldeLio.MyriadPlayoutCore6.Connections.RES.Sessions.RemoteSearchProviderInfo
Imports GaldeLio.Common6.Metrics

Partial Public Class ConnectionSr
  Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)

#Region "Station logo image"

  ''' <summary>
  ''' Sends back the bytes of the logo image for the specified station (if available)
  ''' </summary>
  Public Function ReadStationLogoImage(stationId As Integer) As ObjectResult(Of Byte()) Implements ILogSr.ReadStationLogoImage
    ' The method name constant is shared by the entry and exit trace calls so both lines carry the
    ' same label.
    Const methodName As String = NameOf(ReadStationLogoImage)
    D.EnterMethod(methodName)
    Try
      ' The session is looked up by the SignalR connection id of the caller. If the lookup or any
      ' later step throws, control goes to the Catch and the client gets a failed result carrying
      ' the exception.
      Dim rc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      ' Each call refreshes the session's last-received time, presumably so an active client is
      ' seen as alive.
      rc.UpdateMessageReceivedDate()

      rc.AddToLog(String.Format(RR.ReadingLogoForStationValueText, stationId))

      Dim filename = rc.MyriadDatabase.GetStationLogoFilename(stationId)
      Dim image As Byte() = Nothing
      ' A missing or unset logo file is not an error here. The image simply stays Nothing and a
      ' successful result wrapping Nothing is returned, so the client must treat null bytes as "no
      ' logo".
      If CheckFileExists(filename) Then
        image = IO.File.ReadAllBytes(filename)
      End If
      ' This flag only feeds the trace line and does not change what is returned.
      Dim ok As Boolean = (image IsNot Nothing)
      D.Append($"Result: {ok.ToString}")
      Return New ObjectResult(Of Byte())(image)

    Catch ex As Exception
      ' The same "couldn't find connection" text is reported whatever the exception was, even if
      ' it came from file reading or the database.
      ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
      Return New ObjectResult(Of Byte())(ex)
    Finally
      D.ExitMethod(methodName)
    End Try
  End Function

#End Region

#Region "Live Read Scripts"

  Public Function ReadLiveReadScripts() As ObjectResult(Of List(Of MyriadDatabaseBase.LiveReadScriptInfo)) Implements ILogSr.ReadLiveReadScripts
    Const methodName As String = NameOf(ReadLiveReadScripts)
    D.EnterMethod(methodName)
    Try
      Dim rc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      rc.UpdateMessageReceivedDate()
      rc.AddToLog(RR.ReadLiveReadScriptsText)
      'Credentials not required
      Dim result = rc.MyriadDatabase.ReadLiveReadScripts()
      ' A Nothing list from the database is still returned as a successful wrapper around Nothing.
      ' The ok flag only affects the trace.
      Dim ok As Boolean = result IsNot Nothing
      D.Append($"Result: {ok.ToString}")
      Return New ObjectResult(Of List(Of MyriadDatabaseBase.LiveReadScriptInfo))(result)

    Catch ex As Exception
      ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
      Return New ObjectResult(Of List(Of MyriadDatabaseBase.LiveReadScriptInfo))(ex)
    Finally
      D.ExitMethod(methodName)
    End Try
  End Function

  Public Function ReadLiveReadScript(reference As String) As ObjectResult(Of String) Implements ILogSr.ReadLiveReadScript
    Const methodName As String = NameOf(ReadLiveReadScript)
    D.EnterMethod(methodName)
    Try
      Dim rc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      rc.UpdateMessageReceivedDate()
      rc.AddToLog(String.Format(RR.ReadLiveReadScriptValueText, reference))
      'Credentials not required
      Dim result = rc.MyriadDatabase.ReadLiveReadScript(reference)
      ' As with the list read, an unknown reference that yields Nothing is passed back as a
      ' non-failed result holding Nothing.
      Dim ok As Boolean = result IsNot Nothing
      D.Append($"Result: {ok.ToString}")
      Return New ObjectResult(Of String)(result)

    Catch ex As Exception
      ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
      Return New ObjectResult(Of String)(ex)
    Finally
      D.ExitMethod(methodName)
    End Try
  End Function

  Public Function WriteLiveReadScript(reference As String, script As String) As StringResult Implements ILogSr.WriteLiveReadScript
    Const methodName As String = NameOf(WriteLiveReadScript)
    D.EnterMethod(methodName)
    Try
      Dim rc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      rc.UpdateMessageReceivedDate()
      ' Checks run in a fixed order: the station's remote-admin flag first, then the user's
      ' permission. Only a remote-admin rejection is written to the session log at Important
      ' level, while a permission rejection is only traced.
      If Not rc.CanRemoteAdminister Then
        rc.AddToLog(RR.RejectedWriteLiveReadScriptRemoteAdminNotEnabledErrorText, , RemoteLogging.LoggingLevelEnum.Important)
        Return New StringResult(Nothing, RR.RemoteAdminFeaturesNotEnabledErrorText)

      ElseIf Not If(rc?.MyriadUser?.MyriadPermissions?.General?.CanEditLiveReadScripts, False) Then
        D.Append("Doesn't have CanEditLiveReadScripts permissions")
        Return New StringResult(Nothing, RR.DontHaveCorrectPermissionsToEditLiveReadScriptsErrorText)
      End If

      rc.AddToLog(String.Format(RR.SaveLiveReadScriptValueText, reference))
      ' The database's StringResult is returned unchanged, so success or failure and any message
      ' come straight from the database layer.
      Dim result = rc.MyriadDatabase.WriteLiveReadScript(reference, script)
      D.Append($"Result: {result.ToString}")
      Return result
    Catch ex As Exception
      ' Unlike the read methods, the text produced by ReportError is copied into FailMessage so
      ' the client sees the reported message alongside the exception.
      Dim errorText = ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
      Return New StringResult(Nothing, ex) With {.FailMessage = errorText}
    Finally
      D.ExitMethod(methodName)
    End Try
  End Function

  Public Function DeleteLiveReadScript(reference As String) As BooleanResult Implements ILogSr.DeleteLiveReadScript
    Const methodName As String = NameOf(DeleteLiveReadScript)
    D.EnterMethod(methodName)
    Try
      Dim rc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      rc.UpdateMessageReceivedDate()
      ' Uses the same two gates in the same order as WriteLiveReadScript, returning False with a
      ' message instead of a null string.
      If Not rc.CanRemoteAdminister Then
        rc.AddToLog(PlayoutStringResources.RejectedDeleteLiveReadScriptRemoteAdminNotEnabledText, , RemoteLogging.LoggingLevelEnum.Important)
        Return New BooleanResult(False, RR.RemoteAdminFeaturesNotEnabledErrorText)

      ElseIf Not If(rc?.MyriadUser?.MyriadPermissions?.General?.CanEditLiveReadScripts, False) Then
        D.Append("Doesn't have CanEditLiveReadScripts permissions")
        Return New BooleanResult(False, RR.DontHaveCorrectPermissionsToEditLiveReadScriptsErrorText)
      End If

      rc.AddToLog(PlayoutStringResources.SaveLiveReadScriptReferenceText)
      ' The BooleanResult from the database, including a False for a reference it could not
      ' delete, is passed through as is.
      Dim result = rc.MyriadDatabase.DeleteLiveReadScript(reference)
      D.Append($"Result: {result.ToString}")
      Return result
    Catch ex As Exception
      Dim errorText = ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
      ' On an exception the client gets False, the exception and the ReportError text in
      ' FailMessage.
      Return New BooleanResult(False, ex) With {.FailMessage = errorText}
    Finally
      D.ExitMethod(methodName)
    End Try
  End Function

#End Region

#Region "Preferences"

  ''' <summary>
  ''' The preference methods skip the D tracing and ReportError, so a failure is returned silently
  ''' to the client inside the result object and is not reported on the server.
  ''' </summary>
  Public Function GetAllRemotePreferences() As ObjectResult(Of RemotePreferences) Implements ISecuritySr.GetAllRemotePreferences
    Try
      Dim rc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      rc.UpdateMessageReceivedDate()
      ' The session's whole RemotePreferences object is wrapped and sent, so the client receives
      ' every key at once.
      Return New ObjectResult(Of RemotePreferences)(rc.RemotePreferences)
    Catch ex As Exception
      Return New ObjectResult(Of RemotePreferences)(ex)
    End Try
  End Function

  Public Function GetRemotePreferenceString(key As String, defaultValue As String) As StringResult Implements ISecuritySr.GetRemotePreferenceString
    Try
      Dim rc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      rc.UpdateMessageReceivedDate()
      ' Both the key and the caller's default are handed to the session's preference store. That
      ' store decides whether the default is used.
      Return rc.RemotePreferences.GetPreferenceString(key, defaultValue)
    Catch ex As Exception
      Return New StringResult(Nothing, ex)
    End Try
  End Function

  Public Function GetRemotePreferenceNumber(key As String, defaultValue As Double) As DoubleResult Implements ISecuritySr.GetRemotePreferenceNumber
    Try
      Dim rc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      rc.UpdateMessageReceivedDate()
      Return rc.RemotePreferences.GetPreferenceNumber(key, defaultValue)
    Catch ex As Exception
      ' On an exception the number result carries Double.NaN with the exception, so no real stored
      ' number is mistaken for the failure value.
      Return New DoubleResult(Double.NaN, ex)
    End Try
  End Function

  ''' <summary>
  ''' The preference setters and deleters are gated only by the session lookup. No remote-admin flag
  ''' or user permission is checked before changing the session's preferences.
  ''' </summary>
  Public Function SetRemotePreferenceString(key As String, value As String) As BooleanResult Implements ISecuritySr.SetRemotePreferenceString
    Try
      Dim rc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      rc.UpdateMessageReceivedDate()
      Return rc.RemotePreferences.SetPreferenceString(key, value)
    Catch ex As Exception
      Return New BooleanResult(False, ex)
    End Try
  End Function

  Public Function SetRemotePreferenceNumber(key As String, value As Double) As BooleanResult Implements ISecuritySr.SetRemotePreferenceNumber
    Try
      Dim rc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      rc.UpdateMessageReceivedDate()
      Return rc.RemotePreferences.SetPreferenceNumber(key, value)
    Catch ex As Exception
      Return New BooleanResult(False, ex)
    End Try
  End Function

  Public Function DeleteRemotePreferenceString(key As String) As BooleanResult Implements ISecuritySr.DeleteRemotePreferenceString
    Try
      Dim rc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      rc.UpdateMessageReceivedDate()
      Return rc.RemotePreferences.DeletePreferenceString(key)
    Catch ex As Exception
      Return New BooleanResult(False, ex)
    End Try
  End Function

  Public Function DeleteRemotePreferenceNumber(key As String) As BooleanResult Implements ISecuritySr.DeleteRemotePreferenceNumber
    Try
      Dim rc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      rc.UpdateMessageReceivedDate()
      Return rc.RemotePreferences.DeletePreferenceNumber(key)
    Catch ex As Exception
      Return New BooleanResult(False, ex)
    End Try
  End Function

  Public Function ClearAllRemotePreferences() As BooleanResult Implements ISecuritySr.ClearAllRemotePreferences
    Try
      Dim rc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      rc.UpdateMessageReceivedDate()
      ' Clearing affects only the RemotePreferences of this caller's session, because the store is
      ' reached through the connection's own session object.
      Return rc.RemotePreferences.ClearAllPreferences()
    Catch ex As Exception
      Return New BooleanResult(False, ex)
    End Try
  End Function

#End Region

#Region "Split group ranges"

  Public Function ReadSplitGroupRanges() As ObjectResult(Of List(Of SplitGroupRange)) Implements IMediaSr.ReadSplitGroupRanges
    Const methodName As String = NameOf(ReadSplitGroupRanges)
    D.EnterMethod(methodName)
    Try
      Dim rc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      rc.UpdateMessageReceivedDate()
      Dim ranges = rc.MyriadDatabase.ReadSplitGroupRanges()
      ' The trace records only whether a list came back. A Nothing list is still returned as a
      ' successful wrapper.
      D.Append($"Result: {(ranges IsNot Nothing).ToString}")
      Return New ObjectResult(Of List(Of SplitGroupRange))(ranges)

    Catch ex As Exception
      ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
      Return New ObjectResult(Of List(Of SplitGroupRange))(ex)
    Finally
      D.ExitMethod(methodName)
    End Try
  End Function

  Public Function WriteSplitGroupRanges(ranges As List(Of SplitGroupRange)) As BooleanResult Implements IMediaSr.WriteSplitGroupRanges
    Const methodName As String = NameOf(WriteSplitGroupRanges)
    D.EnterMethod(methodName)
    ' The null check sits before the Try, so the Finally's ExitMethod would not run. The exit is
    ' traced here with a reason instead, which keeps the enter and exit traces paired.
    If ranges Is Nothing Then
      D.ExitMethod(methodName, "No split group ranges")
      Return New BooleanResult(False, PlayoutStringResources.NoSplitGroupRangesSuppliedText)
    End If
    Try
      Dim rc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      With rc
        .UpdateMessageReceivedDate()
        ' There are three gates in order: the station's media-editing flag, then being logged in
        ' (no General permissions), then CanEditStationAttributes. For example, a session with
        ' editing enabled but no MyriadUser stops at the second gate with the not-logged-in text.
        If Not .CanRemoteEditMedia Then
          rc.AddToLog(PlayoutStringResources.RejectedWriteSplitGroupsRangesMediaEditingNotEnabledForStationText)
          Return New BooleanResult(False, DatabaseResources.RemoteEditingFeaturesAreNotEnabledForThisStationText)
        End If
        Dim permissions = .MyriadUser?.MyriadPermissions?.General
        If permissions Is Nothing Then
          D.Append("Not logged in")
          Return New BooleanResult(False, GeneralResources.NotLoggedInText)
        End If
        If Not permissions.CanEditStationAttributes Then
          D.Append("Doesn't have CanEditStationAttributes permissions")
          Return New BooleanResult(False, PlayoutStringResources.DontHaveCorrectPermissionsToEditStationAttributesText)
        End If

        ' The write is logged at Important level before calling the database, so the attempt is
        ' recorded even if the write then fails or throws.
        .AddToLog(PlayoutStringResources.WritingSplitGroupsText, , RemoteLogging.LoggingLevelEnum.Important)
        ' Returning from inside the With block still passes through the Finally, so the exit trace
        ' is written on this path too.
        Return .MyriadDatabase.WriteSplitGroupRanges(ranges)

      End With
    Catch ex As Exception
      ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
      ' This failure path uses the exception-only BooleanResult constructor and, unlike the
      ' live-read-script writers, does not copy the ReportError text into FailMessage.
      Return New BooleanResult(ex)
    Finally
      D.ExitMethod(methodName)
    End Try
  End Function

#End Region

  ''' <summary>
  ''' Records an event with the metrics watcher
  ''' </summary>
  Public Function TrackEvent(eventName As String, props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double)) As VoidResult Implements ISessionSr.TrackEvent
    ' No session lookup or Try block is used here, so any exception from the metrics watcher
    ' reaches the hub caller directly. The props and metrics dictionaries are passed on untouched.
    _Metrics.TrackEvent(eventName, props, metrics)
    Return New VoidResult
  End Function

  ''' <summary>
  ''' Example items for the track event actions
  ''' </summary>
  Public Function GetExampleTrackEventParams() As ObjectResult(Of Dictionary(Of String, String)) Implements ISessionSr.GetExampleTrackEventParams
    ' The sample dictionary covers value edge cases a client may need to send: text containing a
    ' semicolon, an empty string, a null value, and a number carried as text.
    Dim props As New Dictionary(Of String, String)
    props("testItem1") = "Test Value including semicolon;"
    props("EmptyString") = ""
    props("NullString") = Nothing
    ' The number is converted with ToInvariantString rather than a plain ToString, giving the
    ' sample a numeric value in string form.
    props("testFloatNumberAsString") = 123.456.ToInvariantString()
    Return New ObjectResult(Of Dictionary(Of String, String))(props)
  End Function

#Region "Time as words"

  Public Function GetTimeAsWords(time As DateTime) As StringResult Implements IConnectionSr.GetTimeAsWords
    Const methodName As String = NameOf(GetTimeAsWords)
    D.EnterMethod(methodName)
    Try
      Dim rc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      rc.UpdateMessageReceivedDate()

      ' Only the time-of-day part is passed to the provider, so the date is ignored. For example,
      ' 14:15 on any two different days produces the same text.
      Dim result = rc.TimeAsWordsProvider.GetTimeText(time.TimeOfDay)
      Return New StringResult(result)

    Catch ex As Exception
      ' The provider's failures are reported with the same connection error text as the other hub
      ' calls, and the client gets a StringResult with Nothing and the exception.
      ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
      Return New StringResult(Nothing, ex)
    Finally
      D.ExitMethod(methodName)
    End Try
  End Function

#End Region

End Class
