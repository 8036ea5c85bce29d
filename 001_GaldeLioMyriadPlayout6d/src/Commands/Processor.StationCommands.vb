' Carries out station text commands. The verb is parsed into a station command type and the first
' parameter is turned into a station id. The matching branch then checks the mode, the licence
' limit, the open state and on-air control before it acts. Opening and closing run through the
' application dispatcher, names and on-air controller details come from the database, and encoder
' start and stop go through the connection proxies of an open station. Shared state is the
' application's ActiveStations collection keyed by station id, and every branch answers with a
' PerformResult built from resource texts.
Imports GaldeLio.Common6
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadPlayout6d.My.Resources
Imports GaldeLio.Licensing6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands

Namespace Commands
Partial Public Class Processor
    Inherits ProcessorBase

    ''' <summary>
    ''' Every return path calls ExitMethod with the same level, class and name as the EnterMethod
    ''' call, so the debug trace stays paired on each early exit.
    ''' </summary>
    Public Overrides Async Function HandleStationCommandAsync(objectVerb As String, parametersArray() As String) As Task(Of PerformResult)
        Const NameStr As String = "HandleStationCommandAsync"
        Const DebugDetailLevel As DebugMode = 5
        EnterMethod(Of DebugMode)(DebugDetailLevel, ThisClass, NameStr)

        ' An empty or blank verb is rejected before parsing, because the parse below would
        ' otherwise quietly produce the enum's zero value.
        If String.IsNullOrWhiteSpace(objectVerb) Then
            ExitMethod(Of DebugMode, String)(DebugDetailLevel, "failed, no Verb", ThisClass, NameStr)
            Return New PerformResult(PerformResult.ResultEnum.InvalidSyntax, My.Resources.CommandResources.NoVerbText)
        End If

        ' The return value of TryParse is not checked. Parsing ignores case, and an unrecognised
        ' verb leaves the zero value of StationCommandTypeEnum, which the Select below treats like
        ' any other value of that number.
        Dim CommandType As StationCommandTypeEnum = CType(0, StationCommandTypeEnum)
        [Enum].TryParse(objectVerb, True, CommandType)

        Dim vStationId As Integer

        ' ReturnStationId is handled before the parameter check because it takes no parameters and
        ' reports on already open stations rather than on a given id.
        If CommandType = StationCommandTypeEnum.ReturnStationId Then

            'Check whether in Multi-Station Mode
            If My.Application.PlayoutSettings.MultiStationEnabled Then
                ExitMethod(Of DebugMode, String)(DebugDetailLevel, "failed, cannot return StationID in Multi-Station Mode", ThisClass, NameStr)
                ' The -1 value lets a caller that reads only the returned value tell this refusal
                ' apart from a real station id.
                Return New PerformResult(PerformResult.ResultEnum.StationNotFound, My.Resources.CommandResources.StationCannotReturnStationIdInMultiStationModeText, -1)
            End If

            'make sure we got at least one open station
            If My.Application.ActiveStations.Count = 0 Then
                ExitMethod(Of DebugMode, String)(DebugDetailLevel, "no station is open", ThisClass, NameStr)
                ' No open station still counts as Success, so callers must check for the -1 value
                ' rather than the result code.
                Return New PerformResult(PerformResult.ResultEnum.Success, My.Resources.CommandResources.StationNoStationOpenText, -1)
            End If

            ' Takes whichever entry the ActiveStations values enumerate first.
            vStationId = My.Application.ActiveStations.Values.First.StationInfo.StationId

            ExitMethod(Of DebugMode, String)(DebugDetailLevel, "result: " & vStationId.ToString, ThisClass, NameStr)
            ' Return the ID
            Return New PerformResult(PerformResult.ResultEnum.Success, "", vStationId)
        End If

        ' Get the parameters
        If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
            ' All verbs below need at least the station id parameter, so a missing or empty array
            ' stops here with ParameterError.
            ExitMethod(Of DebugMode, String)(DebugDetailLevel, "failed, no parameters", ThisClass, NameStr)
            Return New PerformResult(PerformResult.ResultEnum.ParameterError, GeneralResources.NoParametersText)
        End If

        ' Every branch below uses this id. CloseStation reads -1 as all stations, OpenStation
        ' rejects any negative value, and the other branches pass it straight to database or
        ' ActiveStations lookups, which report unknown ids themselves.
        vStationId = GetStationId(If(parametersArray.Count = 0, "", parametersArray(0)), True)

        Select Case CommandType
            ' Checks run in this order: mode, id range, already open, licence limit, then database
            ' existence. An already open station therefore returns Success even when the limit has
            ' been reached.
            Case StationCommandTypeEnum.OpenStation
                'Check whether in Multi-Station Mode
                If My.Application.PlayoutSettings.MultiStationEnabled Then
                    ExitMethod(Of DebugMode, String)(DebugDetailLevel, "failed, cannot open/close stations in Multi-Station Mode", ThisClass, NameStr)
                    Return New PerformResult(PerformResult.ResultEnum.StationNotFound, My.Resources.CommandResources.StationCannotOpenCloseStationsInMultiStationModeText)
                End If

                'vStationId must be valid station id
                If vStationId < 0 Then
                    ExitMethod(Of DebugMode, String)(DebugDetailLevel, "failed, invalid stationId: " & vStationId, ThisClass, NameStr)
                    Return New PerformResult(PerformResult.ResultEnum.ParameterError, String.Format(My.Resources.CommandResources.StationInvalidStationIdValidValuesColonText, GetValidStationIdsString))
                End If

                'do nothing if already open
                If My.Application.ActiveStations.ContainsKey(vStationId) Then
                    ExitMethod(Of DebugMode, String)(DebugDetailLevel, "nothing to do, already open", ThisClass, NameStr)
                    Return New PerformResult(PerformResult.ResultEnum.Success, My.Resources.CommandResources.StationAlreadyOpenText)
                End If

                'Check whether maximum number of stations are already running
                If My.Application.ActiveStations.Count >= My.Application.AllowedFeatures.MaximumNumberQae Then
                    ExitMethod(Of DebugMode)(DebugDetailLevel, "Maximum number of stations are already open", ThisClass, NameStr)
                    Return New PerformResult(PerformResult.ResultEnum.Failure, My.Resources.CommandResources.StationMaximumNumberStationsAreAlreadyOpenText)
                End If

                Dim StationInfo As StationInfo = Nothing
                ' The id must exist in the database's station list as well as being non-negative;
                ' the StationInfo found here is what OpenStationAsync receives.
                If Not My.Application.MyriadDatabase.Stations.TryGetValue(vStationId, StationInfo) Then
                    ' Station not found
                    ExitMethod(Of DebugMode, String)(DebugDetailLevel, "failed, invalid stationId: " & vStationId, ThisClass, NameStr)
                    Return New PerformResult(PerformResult.ResultEnum.ParameterError, String.Format(My.Resources.CommandResources.StationInvalidStationIdValidValuesColonText, GetValidStationIdsString))
                End If

                ' Dispatcher.Invoke runs the lambda on the dispatcher thread and returns the Task
                ' from OpenStationAsync, which is then awaited here, so the open starts on that
                ' thread and not on the caller's thread.
                Dim vOpened As Boolean = Await My.Application.Dispatcher.Invoke(Function() OpenStationAsync(StationInfo))
                ExitMethod(Of DebugMode, String)(DebugDetailLevel, "result: " & vOpened.ToString, ThisClass, NameStr)
                Return New PerformResult(If(vOpened, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failure))


            ' Closing follows the same mode rule as opening, but a closed or absent station is
            ' reported as Success rather than as an error.
            Case StationCommandTypeEnum.CloseStation
                'Check whether in Multi-Station Mode
                If My.Application.PlayoutSettings.MultiStationEnabled Then
                    ExitMethod(Of DebugMode)(DebugDetailLevel, "failed, cannot open/close stations in Multi-Station Mode", ThisClass, NameStr)
                    Return New PerformResult(PerformResult.ResultEnum.StationNotFound, My.Resources.CommandResources.StationCannotOpenCloseStationsInMultiStationModeText)
                End If

                'make sure we got at least one open station
                If My.Application.ActiveStations.Count = 0 Then
                    ExitMethod(Of DebugMode)(DebugDetailLevel, "nothing to do, no station is open anyway", ThisClass, NameStr)
                    Return New PerformResult(PerformResult.ResultEnum.Success, My.Resources.CommandResources.StationNothingToDoNoStationOpenText)
                End If

                ' An id of -1 closes every open station instead of one.
                If vStationId = -1 Then
                    ' Close all stations
                    Dim CloseStation As Boolean = False
                    For Each item As ActiveStationInfo In My.Application.ActiveStations.Values
                        ' Each close is started through the dispatcher and awaited before the next
                        ' one begins, so stations close one at a time in enumeration order.
                        If Await My.Application.Dispatcher.Invoke(Function() CloseStationAsync(item.StationInfo.StationId)) Then CloseStation = True
                    Next
                    ExitMethod(Of DebugMode, String)(DebugDetailLevel, "result: " & CloseStation.ToString, ThisClass, NameStr)
                    Return New PerformResult(If(CloseStation, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failure))
                End If

                'check that station is open
                If Not My.Application.ActiveStations.ContainsKey(vStationId) Then
                    ' Closing a station that is not open counts as Success, so repeating a close
                    ' command is harmless to the caller.
                    ExitMethod(Of DebugMode, String)(DebugDetailLevel, "success, station is not open", ThisClass, NameStr)
                    Return New PerformResult(PerformResult.ResultEnum.Success, DatabaseResources.StationNotOpenText)
                End If

                ' A single station closes through the dispatcher, as opening does, and the Boolean
                ' it returns becomes Success or Failure.
                Dim vResult As Boolean = Await My.Application.Dispatcher.Invoke(Function() CloseStationAsync(vStationId))
                ExitMethod(Of DebugMode, String)(DebugDetailLevel, "result: " & vResult.ToString, ThisClass, NameStr)
                Return New PerformResult(If(vResult, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failure))


            Case StationCommandTypeEnum.GetStationName
                ' The name is read from the database, not from ActiveStations, so it works for
                ' stations that are not open. ConfigureAwait(False) means the rest of the branch
                ' may continue off the caller's context, which is fine because it only builds the
                ' result.
                Dim updStation = Await My.Application.MyriadDatabase.ReadStationInfoAsync(vStationId, True).ConfigureAwait(False)
                If updStation Is Nothing Then
                    ExitMethod(Of DebugMode, String)(DebugDetailLevel, "failed, unknown stationId", ThisClass, NameStr)
                    Return New PerformResult(PerformResult.ResultEnum.StationNotFound, My.Resources.CommandResources.StationInvalidStationIdText)
                Else
                    Dim vName As String = updStation.StationName
                    ExitMethod(Of DebugMode, String)(DebugDetailLevel, "Returning " & vName, ThisClass, NameStr)
                    Return New PerformResult(PerformResult.ResultEnum.Success, "", vName)
                End If

            Case StationCommandTypeEnum.GetOnAirController, StationCommandTypeEnum.GetOnAirControllerName
                ' One lookup serves both verbs; the inner Select then picks the location id or the
                ' network name from the same record.
                Dim onAirControllerInformation = My.Application.MyriadDatabase.ReadOnAirController(vStationId, True)
                If onAirControllerInformation Is Nothing Then
                    ExitMethod(Of DebugMode, String)(DebugDetailLevel, "failed, unknown stationId", ThisClass, NameStr)
                    Return New PerformResult(PerformResult.ResultEnum.StationNotFound, My.Resources.CommandResources.StationInvalidStationIdText)
                Else
                    Select Case CommandType
                        Case StationCommandTypeEnum.GetOnAirController
                            ' The invariant conversion keeps the returned number the same whatever
                            ' the current culture.
                            Dim vLocation = onAirControllerInformation.OnAirControllerLocationId.ToInvariantString
                            ExitMethod(Of DebugMode, String)(DebugDetailLevel, "Returning " & vLocation, ThisClass, NameStr)
                            Return New PerformResult(PerformResult.ResultEnum.Success, "", vLocation)

                        Case StationCommandTypeEnum.GetOnAirControllerName
                            Dim vLocationName = onAirControllerInformation.LocationNetworkName
                            ExitMethod(Of DebugMode, String)(DebugDetailLevel, "Returning " & vLocationName, ThisClass, NameStr)
                            Return New PerformResult(PerformResult.ResultEnum.Success, "", vLocationName)

                        Case Else
                            ExitMethod(Of DebugMode, String)(DebugDetailLevel, "failed, unknown verb", ThisClass, NameStr)
                            Return New PerformResult(PerformResult.ResultEnum.InvalidVerb, String.Format(My.Resources.CommandResources.InvalidVerbColonText, objectVerb))
                    End Select
                End If

            Case StationCommandTypeEnum.StartEncoder, StationCommandTypeEnum.StopEncoder
                ' Encoder control needs two parameters: the station id at index 0 and the encoder
                ' number at index 1.
                If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                    ExitMethod(Of DebugMode, String)(DebugDetailLevel, "failed, no parameters", ThisClass, NameStr)
                    Return New PerformResult(PerformResult.ResultEnum.ParameterError, My.Resources.CommandResources.NoParametersStationidEncodernumberText)
                End If

                'vStationId must be open
                Dim vActiveStation As ActiveStationInfo = Nothing
                ' The encoder branches need a running station, because encoders exist only on
                ' ActiveStationInfo and not on database records.
                If Not My.Application.ActiveStations.TryGetValue(vStationId, vActiveStation) Then
                    ' not found
                    ExitMethod(Of DebugMode, String)(DebugDetailLevel, "station is not open", ThisClass, NameStr)
                    Return New PerformResult(PerformResult.ResultEnum.Failure, DatabaseResources.StationNotOpenText)
                End If

                ' Val reads the leading number of the text: "3" gives 3 and "abc" gives 0. CType
                ' then rounds half to even, so "2.5" gives encoder 2.
                Dim vEncoder As Integer = CType(Val(parametersArray(1)), Integer)
                With vActiveStation
                    'vStationId must have on air control
                    If .OnAir Is Nothing OrElse Not .OnAir.IsController Then
                        ExitMethod(Of DebugMode, String)(DebugDetailLevel, "does not have On Air Control", ThisClass, NameStr)
                        Return New PerformResult(PerformResult.ResultEnum.Failure, My.Resources.CommandResources.StationNotOnAirControllerText)
                    End If

                    ' The encoder is matched by its configured ConnectionNumber, not by its
                    ' position in the list; if several share a number, the first one is used.
                    Dim vOutputEncoder As BREncoder1ServiceConnection = vActiveStation.Encoders.Where(Function(x) x.Settings.ConnectionNumber = vEncoder).FirstOrDefault
                    If vOutputEncoder Is Nothing Then
                        ' not found
                        ExitMethod(Of DebugMode)(DebugDetailLevel, $"encoder {vEncoder} not found", ThisClass, NameStr)
                        Return New PerformResult(PerformResult.ResultEnum.Failure, String.Format(InternetResources.Encoder0WasNotFoundText, vEncoder))
                    End If

                    ' Control must be allowed in settings, and the check below makes sure a
                    ' connection proxy exists; each failure gets its own message naming the
                    ' encoder number.
                    If vOutputEncoder.EncoderSettings.AllowEncoderControl = False Then
                        ' not allowed
                        ExitMethod(Of DebugMode)(DebugDetailLevel, $"encoder {vEncoder} AllowEncoderControl=false", ThisClass, NameStr)
                        Return New PerformResult(PerformResult.ResultEnum.Failure, String.Format(InternetResources.Encoder0NotConfiguredToAllowStartStopControlText, vEncoder))
                    End If

                    'Check for Connected
                    If vOutputEncoder.SelectedEncoderConnectionProxy Is Nothing Then
                        ExitMethod(Of DebugMode)(DebugDetailLevel, $"encoder {vEncoder} is not connected", ThisClass, NameStr)
                        Return New PerformResult(PerformResult.ResultEnum.Failure, String.Format(InternetResources.NotConnectedToEncoder0Text, vEncoder))
                    End If

                    ' Any exception from the proxy command becomes a Failure carrying the
                    ' exception message, so the command caller gets an answer instead of an error.
                    Try
                        If CommandType = StationCommandTypeEnum.StartEncoder Then
                            vOutputEncoder.SelectedEncoderConnectionProxy?.StartEncoderCommand.Execute()
                        Else
                            vOutputEncoder.SelectedEncoderConnectionProxy?.StopEncoderCommand.Execute()
                        End If

                        ExitMethod(Of DebugMode, String)(DebugDetailLevel, "result: Success", ThisClass, NameStr)
                        Return New PerformResult(PerformResult.ResultEnum.Success)
                    Catch ex As Exception
                        ExitMethod(Of DebugMode, String)(DebugDetailLevel, "failed, exception: " & ex.Message, ThisClass, NameStr)
                        Return New PerformResult(PerformResult.ResultEnum.Failure, ex.Message)
                    End Try
                End With

            ' Unlike the single-encoder branch, this one needs only the station id and acts on
            ' every encoder of that station.
            Case StationCommandTypeEnum.StartAllEncoders, StationCommandTypeEnum.StopAllEncoders
                'vStationId must be open
                Dim vActiveStation As ActiveStationInfo = Nothing
                If Not My.Application.ActiveStations.TryGetValue(vStationId, vActiveStation) Then
                    ' not found
                    ExitMethod(Of DebugMode, String)(DebugDetailLevel, "station is not open", ThisClass, NameStr)
                    Return New PerformResult(PerformResult.ResultEnum.Failure, DatabaseResources.StationNotOpenText)
                End If

                With vActiveStation
                    'vStationId must have on air control
                    If .OnAir Is Nothing OrElse Not .OnAir.IsController Then
                        ExitMethod(Of DebugMode, String)(DebugDetailLevel, "does not have On Air Control", ThisClass, NameStr)
                        Return New PerformResult(PerformResult.ResultEnum.Failure, My.Resources.CommandResources.StationNotOnAirControllerText)
                    End If

                    'we found the station, so start all encoders
                    Dim vSuccess As PerformResult = New PerformResult(PerformResult.ResultEnum.Success)
                    ' Encoders without a connection proxy, or whose settings do not allow control,
                    ' are skipped without any message.
                    For Each item In .Encoders
                        ' Only start encoders if physical encoder connected.
                        If item?.SelectedEncoderConnectionProxy IsNot Nothing AndAlso
                                item.EncoderSettings.AllowEncoderControl Then
                            ' The result code stays Success even when a command throws; each
                            ' failure only appends a formatted line naming its ConnectionNumber.
                            ' With encoders 1 and 2 where 2 throws, the caller gets Success plus
                            ' one message about encoder 2.
                            Try
                                If CommandType = StationCommandTypeEnum.StartAllEncoders Then
                                    item.SelectedEncoderConnectionProxy?.StartEncoderCommand.Execute()
                                Else
                                    item.SelectedEncoderConnectionProxy?.StopEncoderCommand.Execute()
                                End If

                            Catch ex As Exception
                                vSuccess.ResultMessage &= String.Format(GeneralResources.FailedToStartEncoder0ExMessageText, item.Settings.ConnectionNumber)
                            End Try
                        End If
                    Next

                    ExitMethod(Of DebugMode)(DebugDetailLevel, "", ThisClass, NameStr)
                    Return vSuccess
                End With

            ' Reached by any parsed value without a branch of its own; ReturnStationId never gets
            ' here because it returned earlier.
            Case Else
                ' Unknown command
                ExitMethod(Of DebugMode, String)(DebugDetailLevel, "failed, unknown command", ThisClass, NameStr)
                Return New PerformResult(PerformResult.ResultEnum.InvalidVerb, String.Format(My.Resources.CommandResources.InvalidVerbColonText, objectVerb))
        End Select

    End Function
End Class
End Namespace
