' Reads the stations of one type that have any of the given feature enabler codes, and keeps only
' those the connected user may access. The SignalR connection id finds the session's
' RemoteConnection. That connection's database does the read, and its user's permissions filter
' the list. Every outcome, including a closed database or an exception, goes back as an
' ObjectResult and is not thrown to the client.
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources

Partial Public Class ConnectionSr

    ''' <summary>
    ''' 'Reads all stations with one of the enabler codes specified
    ''' </summary>
    Public Async Function ReadFeatureEnabledStations(stationType As StationInfo.StationTypeEnum, features As Stations.EnablerCodeFeaturesFlags) As Task(Of ObjectResult(Of List(Of StationInfo))) Implements ICredentialsSr.ReadFeatureEnabledStations

        ' Because this constant is True, the entry trace always runs, and the Finally block always
        ' writes the matching exit trace.
        Const debugThis = True
        If debugThis Then ___BRDebug.EnterMethod2(DebugMode.Trace, String.Format("stationType:{0}, features: {1}", stationType, features))

        Dim result As ObjectResult(Of List(Of StationInfo))

        ' The outer handler catches failures raised before the inner Try, such as from the session
        ' lookup or the timestamp update.
        Try
            Dim connection As RemoteConnection
            connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            connection.UpdateMessageReceivedDate()
            Try
                connection.AddToLog(String.Format(PlayoutStringResources.ReadingStationsOfTypeValueWithText, stationType, features), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)
                If connection.MyriadDatabase Is Nothing Then
                    ___BRDebug.ReportError(RESStringResources.CouldntFindConnectionErrorText, "Listing the available stations requires an open Myriad Database", True)
                    result = New ObjectResult(Of List(Of StationInfo))(Nothing, PlayoutStringResources.ListingAvailableStationsRequiresOpenMyriadDatabaseText)
                    ' Exit Try leaves only the inner block, so the error result set above is
                    ' returned and the outer Finally still traces the exit.
                    Exit Try
                End If


                Dim resultObj = Await connection.MyriadDatabase.ReadAnyFeaturesEnabledStationsAsync(stationType, features)

                ' The null-conditional makes resultData Nothing when the read returns Nothing, and
                ' that Nothing is passed on unfiltered as the result data.
                Dim resultData As List(Of StationInfo) = resultObj?.Result

                If resultData IsNot Nothing Then
                    ' The loop walks a ToList copy so that Remove does not disturb the list being
                    ' enumerated. With stations 1, 2 and 3, where only 2 is barred, all three are
                    ' visited and resultData ends as 1 and 3.
                    For Each station In resultData.ToList
                        If Not connection.MyriadUser.MyriadPermissions.CanUserAccessStation(connection.MyriadDatabase.DatabaseName, station.StationId) Then

                            resultData.Remove(station)
                        End If
                    Next
                End If

                result = New ObjectResult(Of List(Of StationInfo))(resultData)

            Catch ex As Exception
                ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
                result = New ObjectResult(Of List(Of StationInfo))(ex)
            End Try

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            result = New ObjectResult(Of List(Of StationInfo))(ex)
        Finally
            If debugThis Then ___BRDebug.ExitMethod2(DebugMode.Trace, "")
        End Try

        Return result

    End Function

End Class
