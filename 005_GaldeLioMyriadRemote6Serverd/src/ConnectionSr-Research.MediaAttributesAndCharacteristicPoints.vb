' Hub methods on a partial SignalR hub class that serve log-analysis and live-room pairing
' requests from a remote client. Each method looks up the caller's RemoteConnection from the hub
' context's connection id and marks that a message was just received. It then checks a gate,
' either the Schedule Pro feature flag or the user's permissions, before passing the work to the
' station's playout log or running a database update. Exceptions raised inside the Try blocks are
' caught and returned to the client as failed result objects instead of being rethrown.
Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR
Imports System.Data.SqlClient
Imports GaldeLio.Directory6

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IVoiceTracksSr


#Region "Log Analysis"

    Public Async Function ReadLogItemsMediaAttributesForHours(stationId As Integer, params As ReadLogItemsMediaAttributesParams) As Task(Of ObjectResult(Of List(Of LogItemsMediaAttributes))) Implements IVoiceTracksSr.ReadLogItemsMediaAttributesForHours
        Using e = _BRDebug.EnterBR(Me, "stationId" & stationId)
            Try
                Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
                connection.UpdateMessageReceivedDate()
                'check if we have feature enabled, ask database
                Dim haveFeatureEnabled As Boolean = Await connection.MyriadDatabase.IsStationFeatureEnabledAsync(connection.StationId, Stations.EnablerCodeFeaturesFlags.ScheduleGenerationPro)
                If Not haveFeatureEnabled Then
                    _BRDebug.Append("Does not have Schedule Pro feature")
                    Return New ObjectResult(Of List(Of LogItemsMediaAttributes)) With {.FailMessage = My.Resources.PlayoutStringResources.ThisStationNotEnabledForScheduleProSoNotAbleToShowLogAnalysisText}
                End If
                ' The playout log builds the whole result, and it is passed back unchanged; the
                ' second argument is given as Nothing.
                Dim result As ObjectResult(Of List(Of LogItemsMediaAttributes)) = Await GetPlayoutLog(stationId).ReadLogItemsMediaAttributesForHoursAsync(params, Nothing)

                Return result

            Catch ex As Exception
                _BRDebug.ReportError(Nothing, "couldn't find connection", ex)
                ' A failed ObjectResult that carries the exception, so the client gets a result
                ' object rather than a hub error.
                Return New ObjectResult(Of List(Of LogItemsMediaAttributes))(False, ex)
            End Try
        End Using

    End Function
    Public Async Function GetLogAnalysisCharacteristicPoints(stationId As Integer, analysis As LogAnalysisResult, params As MyriadLog.PopulateLogAnalysisParams) As Task(Of ObjectResult(Of List(Of LogAnalysisResult.BucketResult))) Implements IVoiceTracksSr.GetLogAnalysisCharacteristicPoints
        Using e = _BRDebug.EnterBR(Me)

            Try
                Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
                connection.UpdateMessageReceivedDate()
                'check if we have feature enabled, ask database
                Dim haveFeatureEnabled As Boolean = Await connection.MyriadDatabase.IsStationFeatureEnabledAsync(connection.StationId, Stations.EnablerCodeFeaturesFlags.ScheduleGenerationPro)
                If Not haveFeatureEnabled Then
                    _BRDebug.Append("Does not have Schedule Pro feature")
                    Return New ObjectResult(Of List(Of LogAnalysisResult.BucketResult)) With {.FailMessage = My.Resources.PlayoutStringResources.ThisStationNotEnabledForScheduleProSoNotAbleToShowLogAnalysisText}
                End If

                'call the Myriad code to populate our new log analysis
                GetPlayoutLog(stationId).PopulateLogAnalysis(analysis, params)

                ' The characteristic points are read from the populated analysis. If analysis is
                ' Nothing, the result wraps Nothing instead of throwing.
                Return New ObjectResult(Of List(Of LogAnalysisResult.BucketResult))(analysis?.CharacteristicPoints)

            Catch ex As Exception
                _BRDebug.ReportError(Nothing, "couldn't find connection", ex)
                Return New ObjectResult(Of List(Of LogAnalysisResult.BucketResult))(False, ex)
            End Try
        End Using

    End Function

#End Region

#Region "BR Live"

    Public Async Function PairLiveRoomWithLocation(locationId As Integer, roomID As String, studioKey As String) As Task(Of BooleanResult)
        Using _BRDebug.EnterBR(Me)
            Try
                Dim oContext As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
                oContext.UpdateMessageReceivedDate()
                oContext.AddToLog(String.Format(My.Resources.RESStringResources.RequestToPairLiveRoomWithLocationText, locationId, roomID))


                ' locationId is an Integer but the dictionary holds strings, so it is implicitly
                ' converted, e.g. 12 becomes "12".
                Dim props As New Dictionary(Of String, String) From {
                            {"locationId", locationId}
                        }
                _Metrics.TrackEvent("PairLiveRoomWithLocation", props)

                ' The null-conditional chain returns a failure when the user, their permissions or
                ' the General set is missing, which guards the dereferences on the next check.
                If oContext.MyriadUser?.MyriadPermissions?.General Is Nothing Then
                    Return New BooleanResult(False, My.Resources.RESStringResources.NoSecurityInfoText)
                End If
                ' Access needs either the edit-database-settings permission or a system account. A
                ' non-system user without that permission is rejected before any database work.
                If Not oContext.MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings AndAlso Not oContext.MyriadUser.IsSystemAccount Then
                    Return New BooleanResult(False, My.Resources.PlayoutStringResources.UserNoEditMyriadDatabaseSettingsPermissionSoCannotUpdateTheLocationInfoErrorText)
                End If
                If oContext.MyriadDatabase Is Nothing Then
                    Return New BooleanResult(False, My.Resources.RESStringResources.NoOpenStationDatabaseText)
                End If
                ' The connection and the command are both disposed when this Using block ends,
                ' including on early return or exception.
                Using oConnection As SqlConnection = Await oContext.MyriadDatabase.GetNewDbConnectionAsync(),
                      oUpdateCommand As New SqlCommand("UPDATE Locations SET LiveRoomID=@LiveRoomid, LiveStudioKey=@LiveStudioKey WHERE LocationId=@LocationId", oConnection)
                    oUpdateCommand.Parameters.AddWithValue("@LiveRoomID", roomID)
                    oUpdateCommand.Parameters.AddWithValue("@LiveStudioKey", studioKey)
                    oUpdateCommand.Parameters.AddWithValue("@LocationId", locationId)

                    ' The retry helper returns the number of affected rows. Zero means no
                    ' Locations row has this LocationId, which is reported as a failure below.
                    Dim result As Integer = Await DatabaseMethods.ExecuteNonQueryRetryAsync(oUpdateCommand, 5, 250)
                    If result > 0 Then
                        ' The success log entry is written only after a row has actually changed.
                        oContext.AddToLog(String.Format(My.Resources.RESStringResources.PairedLiveRoomWithLocationText, locationId, roomID))
                        Return New BooleanResult(True)
                    Else
                        Return New BooleanResult(False, My.Resources.RESStringResources.TheLocationCouldNotBeUpdatedText)
                    End If
                End Using
            Catch ex As Exception
                _BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
                ' Any failure in lookup, logging or the update ends up here and is returned as a
                ' false BooleanResult that carries the exception.
                Return New BooleanResult(False, ex)
            End Try
        End Using
    End Function

#End Region
End Class
