' Validates station details sent by a remote SignalR client and then adds or updates them in the
' database. Checks run in a fixed order: the input is present, the station ID is in range, the
' caller's connection allows remote administration, a user is logged in, and that user may edit
' database settings. New stations are then checked for a unique ID and reference, and an API key,
' if given, is used to fetch broadcast details. The first failed check writes its localized
' message with DebugAppend and returns an ObjectResult that carries it. Only when every check
' passes is WriteStationInfo called and the outcome logged on the connection.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR


Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

#Region "IStationSr"

    ''' <summary>
    '''     Validate the supplied station information and write it to the database
    ''' </summary>
    ''' <param name="Params"></param>
    Public Async Function ValidateStationInfo(Params As IStationSr.ValidateStationInfoParams) _
        As Task(Of ObjectResult(Of StationInfo)) Implements IStationSr.ValidateStationInfo
        ' Any exception thrown below, from the lookups, the awaits or the database write, is
        ' caught and returned as a failed result rather than sent to the client as a hub error.
        Try
            ' The null-conditional test rejects both a missing Params object and a Params with no
            ' StationInfo, so later lines can dereference Params.StationInfo directly.
            If Params?.StationInfo Is Nothing Then
                Dim FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoInfoObjectWasSuppliedText
                DebugAppend(FailMessage)

                Return New ObjectResult(Of StationInfo) With {.FailMessage = FailMessage}
            End If

            '  Check the StationID is within range.  0 - 999
            If Not ModGeneral.IsInRange(Params.StationInfo.StationId, 0, 999) Then
                Dim FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationIDMustBeFrom0To999Text
                DebugAppend(FailMessage)

                Return New ObjectResult(Of StationInfo) With {.FailMessage = FailMessage}
            End If

            ' The connection is found by the SignalR connection ID; if none is found, the first
            ' member access in the With block throws and the Catch reports it.
            Dim RemoteConn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            With RemoteConn
                ' The activity date is updated before the permission checks, so rejected calls
                ' still count as activity on the connection.
                .UpdateMessageReceivedDate()

                If Not .CanRemoteAdminister Then
                    Dim FailMessage = MyriadDatabaseCore6.My.Resources.RemoteResources.RemoteAdminFeaturesNotEnabledErrorText
                    DebugAppend(FailMessage)

                    Return New ObjectResult(Of StationInfo) With {.FailMessage = FailMessage}
                End If

                ' A missing user, permission set or General section is treated as not logged in,
                ' which also guards the direct access in the next check.
                If .MyriadUser?.MyriadPermissions?.General Is Nothing Then
                    Dim FailMessage = Localisation.My.Resources.GeneralResources.NotLoggedInText
                    DebugAppend(FailMessage)

                    Return New ObjectResult(Of StationInfo) With {.FailMessage = FailMessage}
                End If

                If Not .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
                    Dim FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText
                    DebugAppend(FailMessage)

                    Return New ObjectResult(Of StationInfo) With {.FailMessage = FailMessage}
                End If

                '  Check for an existing entry - if there is then error with both names in the message....
                If String.IsNullOrWhiteSpace(Params.StationInfo.StationReference) Then
                    ' A blank reference is filled in from the station ID before the uniqueness
                    ' checks, so a generated reference is also tested for duplicates.
                    Params.StationInfo.StationReference = StationInfo.GetStationReference(Params.StationInfo.StationId)
                End If

                ' Duplicate checks run only for new stations; an update with an existing ID is
                ' allowed to overwrite that entry.
                If Params.IsNewStation Then
                    Dim ExistingStation = Await .MyriadDatabase.ReadStationInfoAsync(Params.StationInfo.StationId, True)
                    If ExistingStation IsNot Nothing Then
                        Dim FailMessage = String.Format(
                            MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationIDValueAlreadyExistsInThisDatabaseText,
                            Params.StationInfo.StationId, ExistingStation.ToString())
                        DebugAppend(FailMessage)

                        Return New ObjectResult(Of StationInfo) With {.FailMessage = FailMessage}
                    End If

                    '  Check the station Reference
                    Dim ExistingStationWithSameReference = (From sInfo In .MyriadDatabase.Stations.Values
                                                            Where _
                                                                sInfo.StationReference =
                                                                Params.StationInfo.StationReference).
                        FirstOrDefault()
                    ' The scan of the loaded stations takes the first one whose reference equals
                    ' the requested one, and any match blocks creation.
                    If ExistingStationWithSameReference IsNot Nothing Then
                        Dim FailMessage = String.Format(
                            MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationReferenceValueAlreadyExistsInThisDatabaseForStationValueText,
                            Params.StationInfo.StationReference, ExistingStationWithSameReference.ToString())
                        DebugAppend(FailMessage)

                        Return New ObjectResult(Of StationInfo) With {.FailMessage = FailMessage}
                    End If
                End If

                '  Now check and read the Stations API Key
                If Not String.IsNullOrWhiteSpace(Params.StationInfo.BRApiKey) Then
                    '  read info from BRDotR
                    Dim infoResult = Await BroadcastDotRadio.ReadStationInformationAsync(Params.StationInfo.BRApiKey)
                    ' A Nothing result from the broadcast lookup fails the whole request, and the
                    ' message includes the failure or exception text from infoResult.
                    Dim info = infoResult.Result
                    If info IsNot Nothing Then
                        ' The fetched details are attached to the request parameters; they are not
                        ' passed to WriteStationInfo.
                        Params.BDotRInfo = info
                    Else
                        Dim FailMessage =
                                String.Format(
                                    MyriadPlayoutCore6.My.Resources.PlayoutStringResources.FailedToReadStationInfoFromBroadcastDotRadioUsingAPIKeyValueText,
                                    infoResult.FailOrExceptionMessage())
                        DebugAppend(FailMessage)

                        Return New ObjectResult(Of StationInfo) With {.FailMessage = FailMessage}
                    End If
                End If

                '  Add/Update the database entry
                Dim Result = .MyriadDatabase.WriteStationInfo(Params.StationInfo)

                ' On success the written station is logged under the Database source and returned,
                ' including any reference generated above.
                If CommonMethods.IsSuccess(Result) Then
                    RemoteConn.AddToLog(String.Format(
                    MyriadPlayoutCore6.My.Resources.PlayoutStringResources.WriteStationInfoValueText,
                    Params.StationInfo.ToString()),
                    type:=AppLogItemStruct.SourceTypeEnum.Database)

                    Return New ObjectResult(Of StationInfo)(Params.StationInfo)

                Else
                    ' On failure the log entry includes both the station and the write's failure
                    ' text; Result may be Nothing, so the message is read null-conditionally.
                    RemoteConn.AddToLog(String.Format(
                    MyriadPlayoutCore6.My.Resources.PlayoutStringResources.FaliedToWriteStationInfoValueText,
                    Params.StationInfo.ToString(),
                    Result?.FailOrExceptionMessage()),
                    type:=AppLogItemStruct.SourceTypeEnum.Database)

                    ' The write's own result is wrapped, so the caller receives its failure
                    ' details.
                    Return New ObjectResult(Of StationInfo)(Result)
                End If
            End With
        Catch ex As Exception
            ' Every exception is reported with the connection-not-found text, whatever actually
            ' caused it.
            ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
            ' The exception is wrapped in the result so the remote client receives a failed result
            ' instead of a hub fault.
            Return New ObjectResult(Of StationInfo)(ex)
        End Try
    End Function

#End Region
End Class
