' Three SignalR hub methods delete or restore a station's scheduled playout log item for the
' calling remote client. Each follows the same path. It finds the remote connection for the
' caller, records activity and a log line, and gets the station's playout log. It then reads the
' item's sequence to find the UTC hour the item belongs to. The user's right to edit that hour is
' checked before the log's delete or restore runs. A refusal returns False with a permission
' message, and an exception returns False carrying the exception.
Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
  Inherits Hub(Of ICallbackSr)

#Region "Shared Events"

#End Region

#Region "Shared Properties"

#End Region

#Region "Shared Constructors"

#End Region

#Region "Shared Destructor"


#End Region

#Region "Shared Methods"

#End Region

#Region "Events"


#End Region

#Region "Events Handlers"

#End Region

#Region "Properties"

#End Region

#Region "Constructors"

#End Region

#Region "Destructor"

#End Region

#Region "Methods"

#Region "ILogSr Interface"

''' <summary>
''' Builds the delete request from separate arguments. softDelete goes to the DeleteLogItemParams
''' constructor and deleteVoiceLink sets DeleteVoiceLinkMediaItem, so callers need not build the
''' params object themselves.
''' </summary>
Public Async Function DeleteLogItemAsync(stationId As Integer, reference As Integer, softDelete As Boolean, deleteVoiceLink As Boolean) As Task(Of BooleanResult) Implements ILogSr.DeleteLogItemAsync
  'See Interface to this method for remarks on the method.  

  Const RoutineName As String = NameOf(DeleteLogItemAsync)

  ' The benchmarker sits in a Using block, so it is disposed on every exit, including the early
  ' permission refusal and the catch.
  Using MethodBenchmarker As New MyriadCore6.MethodBenchmarker(
    $"stationId{stationId}",
    RoutineName)

    Try

      ' Context.ConnectionId is the SignalR id of the caller, used to map this hub call to its
      ' remote session.
      Dim OurRemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

      With OurRemoteConnection
        ' Activity is stamped before the permission check, so a refused request still updates the
        ' connection's last-message date.
        .UpdateMessageReceivedDate()
        .AddToLog(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DeletingLogItemText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)

        Dim OurPlayoutLog = GetPlayoutLog(stationId)

        Dim UserCanEdit As Boolean
        ' The sequence must be read before the check because the hour being edited comes from the
        ' item's sequence base, not from the caller.
        Dim SequenceBase = OurPlayoutLog.ReadItemSequence(reference)

        ' AndAlso stops the property read when there is no playout manager client, and IsOnAir is
        ' then False.
        Dim IsOnAir As Boolean = OurRemoteConnection.PlayoutRemoteManagerClient IsNot Nothing AndAlso OurRemoteConnection.PlayoutRemoteManagerClient.IsOnAirController

        ' Any result other than CanEdit refuses the request. The null-conditional passes Nothing
        ' as the database name when the connection has no database.
        If PlayoutCoreShared.CanEditHourResult(OurRemoteConnection.MyriadUser, OurRemoteConnection.MyriadDatabase?.DatabaseName, OurPlayoutLog.StationId, IsOnAir, LogItemSequence.GetUtcDateTimeFromSequenceBase(SequenceBase.SequenceBase), True) <> PlayoutCoreShared.CanEditHourResultEnum.CanEdit Then
          Debug.ExitMethod(RoutineName, "User does not have can permission to edit the scheduled hour")
          Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.UserDoesNotHavePermissionsToEditTheScheduledHourText)
        End If

        ' Despite its name, UserCanEdit holds the outcome of DeleteItemAsync, and that outcome
        ' becomes the result returned to the client.
        UserCanEdit = Await OurPlayoutLog.DeleteItemAsync(New DeleteLogItemParams(reference, softDelete) With {.DeleteVoiceLinkMediaItem = deleteVoiceLink}, True)
        Return New BooleanResult(UserCanEdit)
      End With

    Catch ex As Exception
      ' Any failure in the block, including a failed lookup of the connection, log or item, ends
      ' here and returns False with the exception.
      Debug.ReportError(Nothing, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
      Return New BooleanResult(False, ex)
    End Try

  End Using
End Function

''' <summary>
''' Delete the log item specified by the reference 
''' </summary>
''' <param name="stationId">Identifies the station which owns the log item.</param>
''' <param name="params">Identifies the item(s) to be deleted and options</param>
Public Async Function DeleteLogItemWithParams(stationId As Integer, params As DeleteLogItemParams) As Task(Of BooleanResult) Implements ILogSr.DeleteLogItemWithParams
  'See Interface to this method for remarks on the method.  

  Const RoutineName As String = NameOf(DeleteLogItemWithParams)

  Using MethodBenchmarker As New MyriadCore6.MethodBenchmarker(
    $"stationId{stationId}",
    RoutineName)

    ' A missing params object is rejected before the Try, so no connection lookup, activity stamp
    ' or log line happens. The result is given only a FailMessage.
    If params Is Nothing Then
      Debug.ExitMethod(RoutineName, "No params")
      Return New BooleanResult() With {.FailMessage = MyriadDatabaseCore6.My.Resources.DatabaseResources.NoParamsSuppliedText}
    End If

    Try

      Dim OurRemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

      With OurRemoteConnection
        .UpdateMessageReceivedDate()
        .AddToLog(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DeletingLogItemText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)

        Dim OurPlayoutLog = GetPlayoutLog(stationId)

        Dim UserCanEdit As Boolean
        ' Only params.Reference is read here, so the hour permission is checked for that one
        ' item's position.
        Dim SequenceBase = OurPlayoutLog.ReadItemSequence(params.Reference)

        Dim IsOnAir As Boolean = OurRemoteConnection.PlayoutRemoteManagerClient IsNot Nothing AndAlso OurRemoteConnection.PlayoutRemoteManagerClient.IsOnAirController

        If PlayoutCoreShared.CanEditHourResult(OurRemoteConnection.MyriadUser, OurRemoteConnection.MyriadDatabase?.DatabaseName, OurPlayoutLog.StationId, IsOnAir, LogItemSequence.GetUtcDateTimeFromSequenceBase(SequenceBase.SequenceBase), True) <> PlayoutCoreShared.CanEditHourResultEnum.CanEdit Then
          Debug.ExitMethod(RoutineName, "User does not have can permission to edit the scheduled hour")
          Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.UserDoesNotHavePermissionsToEditTheScheduledHourText)
        End If

        ' Params are passed on unchanged, so the caller's own delete options reach the log as
        ' sent.
        UserCanEdit = Await OurPlayoutLog.DeleteItemAsync(params, True)
        Return New BooleanResult(UserCanEdit)
      End With

    Catch ex As Exception
      ' Any failure in the block ends here and returns False with the exception.
      Debug.ReportError(Nothing, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
      Return New BooleanResult(False, ex)
    End Try

  End Using
End Function

''' <summary>
''' Restore a previously deleted log item.
''' </summary>
''' <param name="stationId">Identifies the station which owns the log item.</param>
''' <param name="reference">Identifies the log item with a unique reference.</param>
Public Async Function RestoreLogItemAsync(stationId As Integer, reference As Integer) As Task(Of BooleanResult) Implements ILogSr.RestoreLogItemAsync
  'See Interface to this method for remarks on the method.  

  Const RoutineName As String = NameOf(RestoreLogItemAsync)

  Using MethodBenchmarker As New MyriadCore6.MethodBenchmarker(
    $"stationId{stationId}",
    RoutineName)

    Try

      Dim OurRemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

      With OurRemoteConnection
        .UpdateMessageReceivedDate()
        ' The log line uses the restoring text; otherwise the setup matches the delete methods.
        .AddToLog(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RestoringLogItemText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)

        Dim OurPlayoutLog = GetPlayoutLog(stationId)

        Dim UserCanEdit As Boolean
        Dim SequenceBase = OurPlayoutLog.ReadItemSequence(reference)

        Dim IsOnAir As Boolean = OurRemoteConnection.PlayoutRemoteManagerClient IsNot Nothing AndAlso OurRemoteConnection.PlayoutRemoteManagerClient.IsOnAirController

        ' Restoring is gated by the same hour permission as deleting, based on where the item's
        ' sequence places it.
        If PlayoutCoreShared.CanEditHourResult(OurRemoteConnection.MyriadUser, OurRemoteConnection.MyriadDatabase?.DatabaseName, OurPlayoutLog.StationId, IsOnAir, LogItemSequence.GetUtcDateTimeFromSequenceBase(SequenceBase.SequenceBase), True) <> PlayoutCoreShared.CanEditHourResultEnum.CanEdit Then
          Debug.ExitMethod(RoutineName, "User does not have can permission to edit the scheduled hour")
          Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.UserDoesNotHavePermissionsToEditTheScheduledHourText)
        End If

        ' Restore takes only the reference, so no soft-delete or voice-link options apply. The
        ' returned flag is passed straight back as the result.
        UserCanEdit = Await OurPlayoutLog.RestoreItemAsync(reference, True)
        Return New BooleanResult(UserCanEdit)
      End With

    Catch ex As Exception
      ' Any failure in the block ends here and returns False with the exception.
      Debug.ReportError(Nothing, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
      Return New BooleanResult(False, ex)
    End Try

  End Using
End Function

#End Region

#End Region

#Region "Functions"

#End Region

End Class
