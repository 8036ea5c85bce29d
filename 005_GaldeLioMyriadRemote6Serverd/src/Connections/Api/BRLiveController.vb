Imports GaldeLio.Common6
Imports GaldeLio.MyriadRemote6.Core
Imports System.Data.SqlClient
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports System.Net
Imports System.Web.Http
Imports System.Web.Http.Description

Namespace Connections.Api
    ''' <summary>
    ''' Links a live studio room to a station location.
    ''' </summary>
    Public Class BRLiveController
        Inherits ApiController

        ''' <summary>
        ''' Pairs a location with a live room by writing roomID and studioKey into that location's
        ''' row. It is an HTTP GET that changes data and is hidden from the API explorer. Callers
        ''' must pass both Authorize and the API-key attribute with write permission, and the result
        ''' is True only when at least one row was updated.
        ''' </summary>
        <HttpGet>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=True)>
        <ApiExplorerSettings(IgnoreApi:=True)>
        Public Async Function PairLiveRoomWithLocation(locationId As Integer, roomID As String, studioKey As String) As Task(Of BooleanResult)

            ' The database is read once here, and this same object supplies the connection below.
            Dim myriadDatabase = RemoteEditEngine.Current.InternalMyriadDatabase

            ' Checked outside the Try so the 503 reaches the caller instead of being turned into a
            ' failed BooleanResult.
            If myriadDatabase Is Nothing Then
                Throw New HttpResponseException(HttpStatusCode.ServiceUnavailable)
            End If

            Try
                ' The request is logged before any database work, so an attempt is recorded even
                ' when the update later fails.
                RemoteEditEngine.Current.SharedLogging.Add(MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.Http, String.Format(My.Resources.RESStringResources.RequestToPairLiveRoomWithLocationText, locationId, roomID))

                Dim logIfExecutionTimeExceeds As New Dictionary(Of String, String)
                logIfExecutionTimeExceeds.Add("locationId", CStr(locationId))

                ' Each call opens its own connection, and both Using blocks dispose the command
                ' and connection on every exit, including the Returns inside them.
                Using sqlConnection As SqlConnection = Await myriadDatabase.GetNewDbConnectionAsync(False)
                    Using sqlCommand As New SqlCommand("UPDATE Locations SET LiveRoomID=@LiveRoomid, LiveStudioKey=@LiveStudioKey WHERE LocationId=@LocationId", sqlConnection)

                        ' Values go in as parameters rather than being joined into the SQL text.
                        sqlCommand.Parameters.AddWithValue("@LiveRoomID", roomID)
                        sqlCommand.Parameters.AddWithValue("@LiveStudioKey", studioKey)
                        sqlCommand.Parameters.AddWithValue("@LocationId", locationId)

                        ' Any exception thrown by this helper is caught below rather than
                        ' escaping.
                        Dim affectedRows = Await DatabaseMethods.ExecuteNonQueryRetryAsync(sqlCommand, 5, 250)

                        ' Zero rows means no location has this LocationId, which is reported as a
                        ' failed result, not an error.
                        If affectedRows > 0 Then
                            RemoteEditEngine.Current.SharedLogging.Add(MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.Http, String.Format(My.Resources.RESStringResources.PairedLiveRoomWithLocationText, locationId, roomID))

                            Return New BooleanResult(True)
                        End If

                        Return New BooleanResult(False, My.Resources.RESStringResources.TheLocationCouldNotBeUpdatedText)

                    End Using
                End Using
            Catch ex As Exception
                ' Failures in logging, connecting or updating all end here: the error is reported,
                ' then returned as a failed BooleanResult carrying the exception, so the caller
                ' gets a normal response instead of an HTTP error.
                ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
                Return New BooleanResult(My.Resources.RESStringResources.CouldNotFindConnectionText, ex)
            End Try
        End Function

    End Class

End Namespace
