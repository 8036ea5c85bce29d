Imports GaldeLio.Common6
Imports GaldeLio.MyriadPlayoutCore6.Commands

Namespace Commands
    Partial Public Class Processor
        Inherits ProcessorBase


        ''' <summary>
        ''' Carries out a REMOTE command by choosing a transport from the verb and sending or
        ''' fetching data with the given parameters. The verb is parsed case-insensitively into
        ''' RemoteCommandTypeEnum and a Select Case runs at most one branch. ACTTCP and ACTCMD send
        ''' text over TCP through TCPConnectionMessageSender, ACTUDP sends one datagram through
        ''' UdpClient, GETREQUEST downloads a URL as a string, and FTPDWN downloads a URL to a local
        ''' file. A verb matching no branch ends in an InvalidVerb result. Each return is preceded
        ''' by ExitMethod, pairing it with the EnterMethod call, and errors raised while sending or
        ''' downloading become a Failed result carrying the exception message.
        ''' </summary>
        Public Overrides Function HandleRemoteCommand(ByVal objectVerb As String, ByVal parametersArray() As String) As PerformResult
            ' Dump level is passed to both EnterMethod and every ExitMethod below, so the trace of
            ' entry and each exit reason is logged at the same level.
            Const DebugThis As DebugMode = DebugMode.Dump
            EnterMethod(DebugThis)
            'e.g. REMOTE ACTTCP|address|port|encodedmessage|1

            If String.IsNullOrWhiteSpace(objectVerb) Then
                ExitMethod(DebugThis, "failed, no Verb")
                ' A blank or whitespace-only verb is rejected before parsing, so the parse below
                ' never sees an empty string.
                Return New PerformResult(PerformResult.ResultEnum.MissingVerb, MyriadPlayoutCore6.My.Resources.CommandResources.NoVerbText)
            End If
            Dim RemoteCommandType As RemoteCommandTypeEnum = 0
            ' Matching ignores case, so "acttcp" selects ACTTCP. The Boolean result is ignored. On
            ' failure the value is left at zero, and control reaches the invalid-verb return at
            ' the end unless zero matches one of the cases.
            [Enum].TryParse(objectVerb, True, RemoteCommandType)

            'Not the object ID. The object is remote.
            'Is there at least 1 parameter but, at least 3 if using ACTTCP.
            If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
                ExitMethod(DebugThis, "failed, no parameters")
                ' This general check guarantees that parametersArray(0) exists in every branch
                ' below. Each branch then applies its own larger minimum.
                Return New PerformResult(PerformResult.ResultEnum.MissingParam, Localisation.My.Resources.GeneralResources.NoParametersText)
            End If

            'Verb is valid and there are parameters.
            'Do the command based on the type
            Select Case RemoteCommandType
                Case RemoteCommandTypeEnum.ACTTCP
                    'If using the ACT TCP command, we need at least 3 parameters
                    If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
                        ExitMethod(DebugThis, "failed, not enough params")
                        ' ACTTCP needs address, port and message in the first three slots. Any
                        ' further parameters are ignored.
                        Return New PerformResult(PerformResult.ResultEnum.MissingParam, MyriadPlayoutCore6.My.Resources.CommandResources.ParametersRequiredIpaddressIpportEncodedmessageText)
                    End If
                    Dim address As String = parametersArray(0)
                    ' Val reads leading digits and ignores trailing text and spaces, so " 8080abc"
                    ' gives 8080 and a blank or non-numeric value gives 0. CInt rounds fractions,
                    ' so "1.6" gives 2.
                    Dim port As Integer = CInt(Val(parametersArray(1)))
                    Dim message As String = parametersArray(2)
                    If String.IsNullOrWhiteSpace(address) Then
                        ExitMethod(DebugThis, "failed, no address")
                        Return New PerformResult(PerformResult.ResultEnum.SpecificParamInvalid, MyriadPlayoutCore6.My.Resources.CommandResources.RemoteIpAddressWasNotSpecifiedText)
                    ElseIf Not IsInRange(port, 1, 65535) Then
                        ExitMethod(DebugThis, "failed, invalid port")
                        Return New PerformResult(PerformResult.ResultEnum.SpecificParamInvalid, MyriadPlayoutCore6.My.Resources.CommandResources.RemoteIpPortInvalidText)
                    End If

                    'See if we have an encoded message, if so, decode
                    '6.6.24005.2100
                    If message > "" Then
                        Try
                            message = System.Net.WebUtility.UrlDecode(message)
                        Catch ex As Exception
                            ' A decoding error is only reported. The message is then sent in its
                            ' undecoded form.
                            ReportError("decoding the remote TCP message string to send", ex)
                        End Try
                    End If

                    'We have a valid address, port and message to send. So send the message.
                    Dim TcpSender As New TCPConnectionMessageSender(DebugMode = DebugMode.Extra5) 'Must change server IP after construction
                    Try
                        With TcpSender
                            ' An empty terminator means the bytes on the wire are exactly the
                            ' decoded message, with nothing appended.
                            .TcpConnection.MessageTerminator = "" 'No terminator at the end after our message is sent
                            ' The send waits at most 30 seconds. A False return falls through to
                            ' the Failed result below.
                            If .SendMessage(address, port, message, TimeSpan.FromSeconds(30), True) Then
                                ExitMethod(DebugThis, "success")
                                Return New PerformResult(PerformResult.ResultEnum.Success, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.RemoteSentMessageTo01Text, address, port))
                            End If
                        End With
                        ExitMethod(DebugThis, "failed")
                        Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.RemoteFailedSendMessageTo01Text, address, port))
                    Catch ex As Exception
                        ExitMethod(DebugThis, "Failed (exception): " & ex.Message)
                        Return New PerformResult(PerformResult.ResultEnum.Failed, ex.Message)
                    Finally
                        ' The Finally block runs after either Return above, so the sender is shut
                        ' down on success, on failure and on exception alike.
                        TcpSender.Shutdown()
                        TcpSender = Nothing
                    End Try

                Case RemoteCommandTypeEnum.ACTUDP
                    'If using the ACT UDP command, we need at least 3 parameters
                    If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
                        ExitMethod(DebugThis, "failed, not enough params")
                        ' ACTUDP uses the same three-parameter layout and validation as ACTTCP.
                        Return New PerformResult(PerformResult.ResultEnum.MissingParam, MyriadPlayoutCore6.My.Resources.CommandResources.ParametersRequiredIpaddressIpportEncodedmessageText)
                    End If
                    Dim address As String = parametersArray(0)
                    Dim port As Integer = CInt(Val(parametersArray(1)))
                    Dim message As String = parametersArray(2)
                    If String.IsNullOrWhiteSpace(address) Then
                        ExitMethod(DebugThis, "failed, no address")
                        Return New PerformResult(PerformResult.ResultEnum.SpecificParamInvalid, MyriadPlayoutCore6.My.Resources.CommandResources.RemoteIpAddressWasNotSpecifiedText)
                    ElseIf Not IsInRange(port, 1, 65535) Then
                        ExitMethod(DebugThis, "failed, invalid port")
                        Return New PerformResult(PerformResult.ResultEnum.SpecificParamInvalid, MyriadPlayoutCore6.My.Resources.CommandResources.RemoteIpPortInvalidText)
                    End If

                    'See if we have an encoded message, if so, decode
                    '6.6.24005.2100
                    If message > "" Then
                        Try
                            message = System.Net.WebUtility.UrlDecode(message)
                        Catch ex As Exception
                            ReportError("decoding the remote udp message string to send", ex)
                        End Try
                    End If

                    'We have a valid address, port and message to send. So send the message.
                    Try
                        ' This outer Try also turns failures while creating the client or setting
                        ' socket options into a Failed result.
                        Dim UdpSender As New Net.Sockets.UdpClient
                        ' Shared use and ReuseAddress allow this socket to bind to a local port
                        ' that another socket may already be using.
                        UdpSender.ExclusiveAddressUse = False
                        UdpSender.Client.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.ReuseAddress, True)
                        Try
                            ' Address 0 is IPAddress.Any, and the local port is the same as the
                            ' destination port, so the datagram leaves from the port it is sent
                            ' to.
                            Dim sourceEndpoint As New System.Net.IPEndPoint(0, port)
                            UdpSender.Client.Bind(sourceEndpoint)
                        Catch ex As Exception
                            ' A bind failure is recorded without stopping the send. The client
                            ' then sends from a port chosen by the system instead.
                            AppendException(ex)
                        End Try

                        Try
                            With UdpSender
                                ' ASCII encoding replaces any non-ASCII character with '?', so
                                ' only 7-bit text reaches the receiver unchanged.
                                Dim RequestData As Byte() = System.Text.Encoding.ASCII.GetBytes(message)
                                Dim NumberSent As Integer = UdpSender.Send(RequestData, RequestData.Length, address, port)

                                If NumberSent >= 0 Then
                                    ExitMethod(DebugThis, "success")
                                    ' The success text includes the byte count, e.g. 5 bytes for
                                    ' "HELLO".
                                    Return New PerformResult(PerformResult.ResultEnum.Success, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.RemoteSentMessage0To12Text, NumberSent, address, port))
                                End If
                            End With
                            ExitMethod(DebugThis, "failed")
                            Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.RemoteFailedSendMessageTo01Text, address, port))
                        Catch ex As Exception
                            ExitMethod(DebugThis, "Failed (exception): " & ex.Message)
                            Return New PerformResult(PerformResult.ResultEnum.Failed, ex.Message)
                        Finally
                            ' Closing in Finally releases the socket and the local port whichever
                            ' way the inner block exits.
                            UdpSender.Close()
                            UdpSender = Nothing
                        End Try
                    Catch ex As Exception
                        ExitMethod(DebugThis, "Failed (exception): " & ex.Message)
                        Return New PerformResult(PerformResult.ResultEnum.Failed, ex.Message)
                    End Try

                Case RemoteCommandTypeEnum.ACTCMD
                    'If using the ACT CMD command, we need at least 2 parameters
                    If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                        ExitMethod(DebugThis, "failed, not enough params")
                        ' ACTCMD takes only an address and a command. The port is not a parameter.
                        Return New PerformResult(PerformResult.ResultEnum.MissingParam, MyriadPlayoutCore6.My.Resources.CommandResources.ParametersRequiredIpaddressEncodedcommandText)
                    End If
                    Dim address As String = parametersArray(0)
                    Dim command As String = parametersArray(1)
                    ' The port is fixed at 6950 for every ACTCMD send.
                    Dim port As Integer = 6950


                    'See if we have an encoded message, if so, decode
                    '6.6.24005.2100
                    If command > "" Then
                        Try
                            command = System.Net.WebUtility.UrlDecode(command)
                        Catch ex As Exception
                            ReportError("decoding the remote command string to send", ex)
                        End Try
                    End If
                    ' Appending an empty string turns a Nothing command into "", so the EndsWith
                    ' call below cannot fail on it.
                    command = command & ""
                    ' The command is sent with a CR LF at its end, e.g. "STATUS" becomes "STATUS"
                    ' & vbCrLf. A command that already ends with CR LF is left as it is.
                    If Not command.EndsWith(vbCrLf) Then command = command & vbCrLf

                    'We have a valid address, port and message to send. So send the message.
                    Dim TcpSender As New TCPConnectionMessageSender(DebugMode = DebugMode.Extra5) 'Must change server IP after construction
                    Try
                        With TcpSender
                            ' Because the terminator is empty, the CR LF added above is the only
                            ' line ending sent.
                            .TcpConnection.MessageTerminator = "" 'No terminator at the end after our message is sent
                            If .SendMessage(address, port, command, TimeSpan.FromSeconds(30), True) Then
                                ExitMethod(DebugThis, "success")
                                Return New PerformResult(PerformResult.ResultEnum.Success, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.RemoteSentMessageTo01Text, address, port))
                            End If
                        End With
                        ExitMethod(DebugThis, "failed")
                        Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.RemoteFailedSendMessageTo01Text, address, port))
                    Catch ex As Exception
                        ExitMethod(DebugThis, "Failed (exception): " & ex.Message)
                        Return New PerformResult(PerformResult.ResultEnum.Failed, ex.Message)
                    Finally
                        ' As in ACTTCP, the sender is shut down after every outcome of the Try.
                        TcpSender.Shutdown()
                        TcpSender = Nothing
                    End Try

                Case RemoteCommandTypeEnum.GETREQUEST
                    'If using the HTTP get request command, we need at least 1 parameters
                    If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
                        ExitMethod(DebugThis, "failed, not enough params")
                        Return New PerformResult(PerformResult.ResultEnum.MissingParam, MyriadPlayoutCore6.My.Resources.CommandResources.ParametersRequiredUrlText)
                    End If
                    ' Only the first parameter is used. Any further parameters are ignored.
                    Dim url As String = parametersArray(0)
                    If String.IsNullOrWhiteSpace(url) Then
                        ExitMethod(DebugThis, "failed, no url")
                        Return New PerformResult(PerformResult.ResultEnum.SpecificParamInvalid, MyriadPlayoutCore6.My.Resources.CommandResources.RemoteUrlWasNotSpecifiedText)
                    End If

                    'We have a valid URL, so send the get request.
                    Using WebClient As New System.Net.WebClient
                        Try
                            ' The downloaded body is returned as the third argument of the
                            ' PerformResult, so the caller receives the response text as well as
                            ' the status message.
                            Dim webData As String = WebClient.DownloadString(url)
                            ExitMethod(DebugThis, "success")
                            Return New PerformResult(PerformResult.ResultEnum.Success, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.RemoteRequestedUrl0Text, url), webData)
                        Catch ex As Exception
                            ExitMethod(DebugThis, "Failed (exception): " & ex.Message)
                            ' The Using block disposes the WebClient after this Return and after
                            ' the success Return alike.
                            Return New PerformResult(PerformResult.ResultEnum.Failed, ex.Message)
                        End Try
                    End Using

                Case RemoteCommandTypeEnum.FTPDWN
                    'If using the FTP download file command, we need at least 2 parameters (and at most 4)
                    If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                        ExitMethod(DebugThis, "failed, not enough params")
                        Return New PerformResult(PerformResult.ResultEnum.MissingParam, MyriadPlayoutCore6.My.Resources.CommandResources.ParametersRequiredUrlFilenameUsernameOptionalPasswordOptionalText)
                    End If
                    ' The URL is the source and fileName the local path that the download is
                    ' written to.
                    Dim url As String = parametersArray(0)
                    Dim fileName As String = parametersArray(1)
                    If String.IsNullOrWhiteSpace(url) Then
                        ExitMethod(DebugThis, "failed, no url")
                        Return New PerformResult(PerformResult.ResultEnum.SpecificParamInvalid, MyriadPlayoutCore6.My.Resources.CommandResources.RemoteUrlWasNotSpecifiedText)
                    End If

                    'We have a valid URL, and filename, so send the get request.
                    Using WebClient As New System.Net.WebClient
                        Try
                            With WebClient
                                ' Credentials are optional. The third parameter is the username
                                ' and the fourth, when present, is the password, otherwise an
                                ' empty string.
                                If parametersArray.Count >= 3 Then
                                    Dim username As String = parametersArray(2)
                                    Dim password As String = If(parametersArray.Count >= 4, parametersArray(3), "")
                                    ' Credentials are attached only when the username or the
                                    ' password is non-blank. Otherwise the request is made without
                                    ' them.
                                    If Not String.IsNullOrWhiteSpace(username) OrElse Not String.IsNullOrWhiteSpace(password) Then
                                        .Credentials = New System.Net.NetworkCredential(username, password)
                                    End If
                                End If
                                .DownloadFile(url, fileName)
                                ExitMethod(DebugThis, "success")
                                ' On success no message text is returned, only the Success status.
                                Return New PerformResult(PerformResult.ResultEnum.Success)
                            End With
                        Catch ex As Exception
                            ExitMethod(DebugThis, "Failed (exception): " & ex.Message)
                            Return New PerformResult(PerformResult.ResultEnum.Failed, ex.Message)
                        End Try
                    End Using
            End Select

            ExitMethod(DebugThis, "failed, unknown command")
            ' Reached when the parsed verb matched no case above. The original verb text is shown
            ' in the message, e.g. "FOO".
            Return New PerformResult(PerformResult.ResultEnum.InvalidVerb, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.InvalidVerbColonText, objectVerb))
        End Function

    End Class

End Namespace
