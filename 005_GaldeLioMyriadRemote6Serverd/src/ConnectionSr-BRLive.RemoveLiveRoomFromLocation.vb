' Clears the live room link for one location on behalf of a SignalR caller. It finds the caller's
' connection from the hub context and logs the request. It then checks that the caller may edit
' database settings, runs one UPDATE against the station database, and succeeds only when that
' UPDATE changes a row.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadCore6
Imports Microsoft.AspNet.SignalR
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports Newtonsoft.Json.Linq

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

#Region "RemoveLiveRoomFromLocation"
    Public Async Function RemoveLiveRoomFromLocation(ByVal locationId As Integer) As Task(Of BooleanResult) Implements IConnectionSr.RemoveLiveRoomFromLocation
        ___BRDebug.EnterMethod2(DebugMode)

        Try
            ' If no connection matches the SignalR connection id, the member calls below throw,
            ' and the Catch block reports the error with the couldn't-find-connection text.
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With connection
                .UpdateMessageReceivedDate()

                .AddToLog(String.Format(PlayoutStringResources.RequestToRemoveLinkToLiveRoomForLocationValueText, locationId))
            End With

            _Metrics.TrackEvent("RemoveLiveRoomFromLocation", New Dictionary(Of String, String) From {{"locationId", locationId}})

            ' A user whose permission chain is incomplete gets the no-security-info failure. A
            ' system account passes even without CanEditDatabaseSettings.
            If connection.MyriadUser Is Nothing OrElse connection.MyriadUser.MyriadPermissions Is Nothing OrElse connection.MyriadUser.MyriadPermissions.General Is Nothing Then
                Return New BooleanResult(False, My.Resources.RESStringResources.NoSecurityInfoText)
            ElseIf (Not connection.MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings) AndAlso Not connection.MyriadUser.IsSystemAccount Then
                Return New BooleanResult(False, PlayoutStringResources.UserDoesNotHaveCorrectDatabasePermissionsToUpdateTheLocationInfoText)
            End If

            If connection.MyriadDatabase Is Nothing Then Return New BooleanResult(False, My.Resources.RESStringResources.NoOpenStationDatabaseText)

            ' The Using block below disposes this database connection on every exit path,
            ' including the early returns inside it.
            Dim dbConnection = Await connection.MyriadDatabase.GetNewDbConnectionAsync()

            Using dbConnection

                Using cmd As New SqlCommand("UPDATE Locations SET LiveRoomID=NULL, LiveStudioKey=NULL WHERE LocationId=@LocationId", dbConnection)
                    cmd.Parameters.AddWithValue("@LocationId", locationId)

                    ' The retry helper is given 5 and 250 as its retry settings. The result is the
                    ' number of rows affected, so a locationId such as 42 that has no row returns
                    ' 0 and takes the failure branch.
                    Dim result = Await DatabaseMethods.ExecuteNonQueryRetryAsync(cmd, 5, 250)
                    If result > 0 Then
                        connection.AddToLog(String.Format(PlayoutStringResources.RemovedLinkToLiveRoomForLocationValueText, locationId))

                        Return New BooleanResult(True)
                    Else
                        Return New BooleanResult(False, My.Resources.RESStringResources.TheLocationCouldNotBeUpdatedText)
                    End If
                End Using

            End Using
        Catch ex As Exception
            ' Any failure in lookup, permissions or SQL ends here and is returned to the caller as
            ' a failed result carrying the exception.
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True)
            Return New BooleanResult(False, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode)
        End Try
    End Function
#End Region

End Class
