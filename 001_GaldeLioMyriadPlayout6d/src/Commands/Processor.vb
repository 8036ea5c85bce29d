Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.Common6
Imports System.Collections.ObjectModel
Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Threading

Namespace Commands
Partial Public Class Processor
    Inherits ProcessorBase

    Private _UDPClient As UdpClient
    Private _UDPCancellationTokenSource As CancellationTokenSource

    ''' <summary>
    ''' Dispatches in two passes: verbs that need no parameters are answered first, and only the
    ''' rest are checked for a parameter before the Wait case runs.
    ''' </summary>
    Public Overrides Function HandleCommandsCommand(objectVerb As String, parametersArray() As String) As PerformResult
        BRDebug.EnterMethod()
        If String.IsNullOrWhiteSpace(objectVerb) Then
            BRDebug.ExitMethod("failed, no Verb")
            Return New PerformResult(PerformResult.ResultEnum.Custom, MyriadPlayoutCore6.My.Resources.CommandResources.NoVerbText)
        End If

        Dim CommandsCommandType As CommandsCommandTypeEnum = Nothing
        ' Parsing ignores case, so "wait" matches Wait; if parsing fails the variable holds the
        ' enum's zero value, so an unknown verb is handled as whichever member has that value.
        [Enum].TryParse(objectVerb, True, CommandsCommandType)

        Select Case CommandsCommandType
            Case CommandsCommandTypeEnum.GetList
                BRDebug.ExitMethod("success")
                ' The list from GetAllCommands is returned as the result's data, with an empty
                ' message.
                Return New PerformResult(PerformResult.ResultEnum.Success, "", GetAllCommands)

            Case CommandsCommandTypeEnum.End
                BRDebug.ExitMethod("success")
                Return New PerformResult(PerformResult.ResultEnum.Success)

            Case CommandsCommandTypeEnum.Read
                BRDebug.ExitMethod("success")
                Return New PerformResult(PerformResult.ResultEnum.Success)

            ' Both verbs send the first parameter back as the return value, or Nothing when no
            ' parameters are given.
            Case CommandsCommandTypeEnum.WriteAndRead, CommandsCommandTypeEnum.WriteZValue
                Dim DataValue As Object = Nothing
                If parametersArray IsNot Nothing AndAlso parametersArray.Count > 0 Then
                    DataValue = parametersArray(0)
                End If

                BRDebug.ExitMethod("success")
                Return New PerformResult(PerformResult.ResultEnum.ReturnValue, "", DataValue)

        End Select

        ' Because this check comes after the first Select, an unrecognised verb with no parameters
        ' is reported as missing parameters rather than as an invalid verb.
        If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
            BRDebug.ExitMethod("failed, no parameters")
            Return New PerformResult(PerformResult.ResultEnum.MissingParameters, Localisation.My.Resources.GeneralResources.NoParametersText)
        End If

        Dim IntegerValue As Integer = CInt(Val(parametersArray(0)))

        Select Case CommandsCommandType
            Case CommandsCommandTypeEnum.Wait
                ' Val reads the number at the start of the text, so "1.5" gives 1.5 seconds and
                ' non-numeric text gives 0, which the check below rejects.
                Dim TotalSeconds As Double = Val(parametersArray(0))

                If TotalSeconds <= 0 Then
                    BRDebug.ExitMethod("invalid Wait length")
                    Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.InvalidNumberSecondsMustBeMoreThanZeroColonText, parametersArray(0)))
                End If

                Try
                    Dim WaitStopwatch As Stopwatch = Stopwatch.StartNew
                    ' Sleep blocks the calling thread, and CInt rounds to whole milliseconds, so
                    ' 0.0004 seconds becomes 0 ms; a length too large for Integer overflows and is
                    ' handled by the Catch below.
                    Threading.Thread.Sleep(CInt(TotalSeconds * 1000))
                    WaitStopwatch.Stop()
                    BRDebug.ExitMethod("success")
                    ' The message gives both the requested seconds and the measured milliseconds,
                    ' so any gap between the asked-for wait and the actual wait is visible.
                    Return New PerformResult(PerformResult.ResultEnum.Success, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.WaitedFor0SecondsActualWaitWas1MsText, TotalSeconds, WaitStopwatch.ElapsedMilliseconds))
                Catch ex As Exception
                    BRDebug.ExitMethod("Failed (exception): " & ex.Message)
                    Return New PerformResult(PerformResult.ResultEnum.Failed, ex.Message)
                End Try

            Case Else
                BRDebug.ExitMethod("failed, unknown command")
                Return New PerformResult(PerformResult.ResultEnum.InvalidVerb, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.InvalidVerbColonText, objectVerb))

        End Select

    End Function

End Class
End Namespace
