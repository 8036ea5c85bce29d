Imports System.Collections.Concurrent
Imports System.Net.Http
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Classes
Imports GaldeLio.Common6.Directory
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Classes
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports Newtonsoft.Json

Namespace Commands
Partial Public Class Processor
    Inherits ProcessorBase

    ''' <summary>
    ''' Loops on the UDP client until the token is cancelled. ReceiveAsync is given no token, so a
    ''' cancel is only seen after the next datagram arrives or the client is disposed. Disposing the
    ''' client ends the loop, and any other exception is swallowed so that receiving goes on.
    ''' </summary>
    Private Async Sub AcceptUdpConnectionsAsync(client As Net.Sockets.UdpClient, ct As CancellationToken)
        While Not ct.IsCancellationRequested
            Try
                Dim r = Await client.ReceiveAsync()
                ' Each datagram is decoded as ASCII, so any byte above 127 becomes a question
                ' mark.
                Dim s = Text.Encoding.ASCII.GetString(r.Buffer)
                ' The command task is not awaited, so the next receive starts at once and the
                ' PerformResult is discarded; nothing is sent back to the UDP sender.
                If s > "" Then PerformCommandAsync(s, "", CommandSourceEnum.UDP, 0)
            Catch ex As ObjectDisposedException
                Exit While
            Catch ex As Exception
            End Try
        End While
    End Sub
#Region "Mixer"
    ''' <summary>
    ''' Always returns a failure. A blank verb gives noverb, and any other verb gives UnknownCommand
    ''' with the not-supported text.
    ''' </summary>
    Public Overrides Async Function HandleMixerCommandAsync(objectVerb As String, parametersArray() As String) As Task(Of PerformResult)

        Const THISMETHOD As String = "HandleMixerCommandAsync"
        ___BRDebug.EnterMethod2(DebugMode.Commands, "", THISMETHOD)
        If String.IsNullOrWhiteSpace(objectVerb) Then
            ' Task.CompletedTask is already complete, so this Await does not yield, and the method
            ' finishes synchronously on both paths.
            Await Task.CompletedTask
            ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no Verb", THISMETHOD)
            Return New PerformResult(PerformResult.ResultEnum.noverb, MyriadPlayoutCore6.My.Resources.CommandResources.NoVerbText)
        Else
            ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, Mixer commands not supported in this product", THISMETHOD)
            Return New PerformResult(PerformResult.ResultEnum.UnknownCommand, MyriadPlayoutCore6.My.Resources.CommandInfoResources.MixerCommandsNotSupportedInThisProductText)
        End If

    End Function
#End Region

    ''' <summary>
    ''' Runs the received text as a serial command, then writes the PerformResult back to the same
    ''' port as one JSON line. A failed write is swallowed, so the caller gets no sign that the
    ''' reply was lost.
    ''' </summary>
    Private Async Sub DoSerialCommandAsync(sender As IO.Ports.SerialPort, combinedMessageString As String)
        Dim r = Await PerformCommandAsync(combinedMessageString, "", CommandSourceEnum.Serial, 0)

        Try
            sender.WriteLine(JsonConvert.SerializeObject(r))
        Catch ex As Exception

        End Try
    End Sub


#Region "Hardware"
    ''' <summary>
    ''' Handles three hardware verbs: hwls reads a line's state, hwp sets one, and hwpulse turns one
    ''' on for a time. Each takes a device number and a line number first.
    ''' </summary>
    Public Overrides Async Function HandleHardwareCommandAsync(objectVerb As String, parametersArray() As String) As Task(Of PerformResult)

        Const THISMETHOD As String = "HandleHardwareCommandAsync"
        ___BRDebug.EnterMethod2(DebugMode.Commands, "", THISMETHOD)
        If String.IsNullOrWhiteSpace(objectVerb) Then
            ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no Verb", THISMETHOD)
            Return New PerformResult(PerformResult.ResultEnum.noverb, MyriadPlayoutCore6.My.Resources.CommandResources.NoVerbText)
        Else
            Dim tVerb As HardwareCommandTypeEnum = Nothing
            ' If the verb does not parse, tVerb keeps its default value, so the Select goes by
            ' that value and not by the text in objectVerb.
            [Enum].TryParse(objectVerb, True, tVerb)
            Dim hw As HardwareManager = My.Application.HardwareManager
            Select Case tVerb
                Case HardwareCommandTypeEnum.hwls
                    If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no parameters", THISMETHOD)
                        Return New PerformResult(PerformResult.ResultEnum.MissingParameters, MyriadPlayoutCore6.My.Resources.CommandResources.NoParametersRequireDevicenumberLinenumberText)
                    End If
                    ' Val reads the leading number, so "2x" gives device 2 and "abc" gives 0.
                    Dim hla As New HardwareManagerBase.LineAddress(CInt(Val(parametersArray(0))), CInt(Val(parametersArray(1))))
                    Dim result As HardwareLineStateEnum = Await hw.GetHardwareLineStateAsync(hla)
                    ___BRDebug.ExitMethod2(DebugMode.Commands, $"result: {result.ToString}", THISMETHOD)
                    ' Only a state equal to -1 counts as a failure. The state's name is returned
                    ' as the value.
                    Return New PerformResult(If(result <> -1, PerformResult.ResultEnum.ok, PerformResult.ResultEnum.Failed), "", result.ToString)
#Region "hwp"
                Case HardwareCommandTypeEnum.hwp
                    If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no parameters", THISMETHOD)
                        Return New PerformResult(PerformResult.ResultEnum.MissingParameters, MyriadPlayoutCore6.My.Resources.CommandResources.NoParametersRequireDevicenumberLinenumberLinestateText)
                    End If
                    Dim hla As New HardwareManagerBase.LineAddress(CInt(Val(parametersArray(0))), CInt(Val(parametersArray(1))))
                    Dim state As HardwareLineStateEnum = -1
                    ' Enum.TryParse ignores case and also accepts a numeric string, even one that
                    ' matches no named state.
                    If Not [Enum].TryParse(parametersArray(2), True, state) Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, $"failed, invalid state: { parametersArray(2)}", THISMETHOD)
                        Return New PerformResult(PerformResult.ResultEnum.MissingParameters, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.InvalidHardwareLineStateValidValuesAreColonText, GetValidHWLineStatesString))
                    End If
                    ' The line is set with a one-second time span. hwpulse makes the same call
                    ' with the caller's duration instead.
                    Dim result As Boolean = Await hw.SetHardwareLineAsync(hla, state, TimeSpan.FromSeconds(1))
                    ___BRDebug.ExitMethod2(DebugMode.Commands, $"result: {result.ToString}", THISMETHOD)
                    Return New PerformResult(If(result, PerformResult.ResultEnum.ok, PerformResult.ResultEnum.Failed))
#End Region
#Region "hwpulse"
                Case HardwareCommandTypeEnum.hwpulse
                    If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no parameters", THISMETHOD)
                        Return New PerformResult(PerformResult.ResultEnum.MissingParameters, MyriadPlayoutCore6.My.Resources.CommandResources.NoParametersRequireDevicenumberLinenumberDurationText)
                    End If
                    Dim hla As New HardwareManagerBase.LineAddress(CInt(Val(parametersArray(0))), CInt(Val(parametersArray(1))))
                    Dim duration As Single = 1
                    ' Single.TryParse uses the current culture, so whether "2.5" is accepted
                    ' depends on the decimal separator.
                    If Not Single.TryParse(parametersArray(2), duration) Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, $"failed, invalid duration: { parametersArray(2)}", THISMETHOD)
                        Return New PerformResult(PerformResult.ResultEnum.MissingParameters, MyriadPlayoutCore6.My.Resources.CommandResources.InvalidHardwarePulseDurationText)
                    End If
                    ' A zero or negative duration is raised to 0.001 seconds. For example, "-3"
                    ' becomes a 1 ms pulse.
                    If duration <= 0 Then duration = 0.001 '1ms to reverse it
                    ' The duration is in seconds, so 2.5 gives a TimeSpan of 2500 ms with the line
                    ' On.
                    Dim result As Boolean = Await hw.SetHardwareLineAsync(hla, HardwareLineStateEnum.On, TimeSpan.FromSeconds(duration))
                    ___BRDebug.ExitMethod2(DebugMode.Commands, $"result: {result.ToString}", THISMETHOD)
                    Return New PerformResult(If(result, PerformResult.ResultEnum.ok, PerformResult.ResultEnum.Failed))
#End Region
                ' Verbs that failed to parse reach this branch only if the enum's default value is
                ' not one of the three cases above.
                Case Else
                    ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, unknown command", THISMETHOD)
                    Return New PerformResult(PerformResult.ResultEnum.UnknownCommand, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.InvalidVerbColonText, objectVerb))
            End Select
        End If
    End Function
#End Region

End Class
End Namespace
