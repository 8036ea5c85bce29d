' These methods list stations for the remote client. Two thin entry points build a
' ReadStationsParams and delegate to ReadStationsWithParams, which does all the work. It first
' refuses newer clients that did not sign in with a one-time pin when the directory requires MFA.
' It then requires an open Myriad database, reads the matching stations and removes any the user
' may not access. Inner failures are wrapped in RemoteException and rethrown to the outer handler,
' which reports them and returns a failed result.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.Directory6

Partial Public Class ConnectionSr

    ''' <summary>
    ''' IsEnabled is fixed to True here. ReadAllStations passes its nullable isEnabled through
    ''' unchanged instead.
    ''' </summary>
    Public Function ReadStations(stationType As StationInfo.StationTypeEnum?) As ObjectResult(Of List(Of StationInfo)) Implements MyriadPlayoutCore6.IStationSr.ReadStations
        Return ReadStationsWithParams(New MyriadDatabaseBase.ReadStationsParams With {.StationType = stationType, .IsEnabled = True})
    End Function


    Public Function ReadAllStations(stationType As StationInfo.StationTypeEnum?, isEnabled As Boolean?) As ObjectResult(Of List(Of StationInfo)) Implements MyriadPlayoutCore6.IStationSr.ReadAllStations
        Return ReadStationsWithParams(New MyriadDatabaseBase.ReadStationsParams With {.StationType = stationType, .IsEnabled = isEnabled})
    End Function


    Public Function ReadStationsWithParams(params As MyriadDatabaseBase.ReadStationsParams) As ObjectResult(Of List(Of StationInfo)) Implements MyriadPlayoutCore6.IStationSr.ReadStationsWithParams
        ' A Nothing argument is replaced with default parameters, so the later reads of
        ' params.StationType cannot fail.
        If params Is Nothing Then params = New MyriadDatabaseBase.ReadStationsParams()
        Dim Enter = EnterMethod($"stationType:{params.StationType}")
        Try
            Dim Connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId) 'Find connection from this call
            Connection.UpdateMessageReceivedDate()
            ' The refusal applies only when all four conditions hold: client version 6.1.23111 or
            ' later, a sign-in method other than OTP, the user's LoginDisableMFA flag cleared, and
            ' MFA required for remote authentication. For example, a 6.1.20000 client fails the
            ' first test and goes straight on to the listing. AndAlso short-circuits, so the
            ' directory settings are read only once the first three conditions hold. If MyriadUser
            ' is not a Contact, the DirectCast throws and the outer Catch handles it.
            If Connection.ClientSoftwareVersion >= New Version(6, 1, 23111) AndAlso Connection.AuthenticationMethod <> RemoteConnection.AuthenticationMethodEnum.OTP AndAlso
                    Not DirectCast(Connection.MyriadUser, Contact).LoginDisableMFA AndAlso Connection.DirectoryDatabase.DirectorySettings.IsMFARequiredRemoteAuth Then
                'For newer versions the user must sign in using OTP because we don't have permission to get the station without this
                Connection.AddToLog(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DidNotSignInWithOTPRefusedListingOfStationInfoText, AppLogItemStruct.SourceTypeEnum.Station, RemoteLogging.LoggingLevelEnum.Info)
                Return New ObjectResult(Of List(Of StationInfo))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.YouMustSignInWithYourOneTimePinText)
            End If
            Try
                Connection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReadingStationsOfTypeValueText, params.StationType), AppLogItemStruct.SourceTypeEnum.Station, RemoteLogging.LoggingLevelEnum.Info)
                ' Without an open database, the error is reported and a failure result is returned
                ' before any read is attempted.
                If Connection.MyriadDatabase Is Nothing Then ReportError(RESStringResources.CouldntFindConnectionErrorText, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ListingAvailableStationsRequiresOpenMyriadDatabaseText, True) : Return New ObjectResult(Of List(Of StationInfo))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ListingAvailableStationsRequiresOpenMyriadDatabaseText)
                Dim result = Connection.MyriadDatabase.ReadStationInfos(params)
                If result?.Result IsNot Nothing Then
                    ' The loop walks a ToList copy, so stations can be removed from the original
                    ' list without invalidating the enumeration. Removing items while enumerating
                    ' the original list would throw.
                    For Each stationInfo In result.Result.ToList
                        If Not Connection.MyriadUser.MyriadPermissions.CanUserAccessStation(Connection.MyriadDatabase.DatabaseName, stationInfo.StationId) Then
                            result.Result.Remove(stationInfo)
                        End If
                    Next
                End If
                ' The trace records "null" or the item count left after filtering.
                Enter.Append($"Result:{If(result?.Result Is Nothing, "null", $"{result.Result.Count} items")}")
                Return result
            Catch ex As Exception
                ' Wrapping and rethrowing sends inner failures to the outer Catch, which reports
                ' them and turns them into the returned failure result.
                Throw New RemoteException(ex)
            End Try
        Catch ex As Exception
            ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of List(Of StationInfo))(ex)
        Finally
            ExitMethod(Enter)
        End Try
    End Function

End Class
