Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods

Namespace Commands
Partial Public Class Processor
    Inherits ProcessorBase

    ''' <summary>
    ''' Checks run in a fixed order (cloud connection, verb, parameters, then the enable setting for
    ''' Open) and each refusal returns its own result code instead of throwing.
    ''' </summary>
    Public Overrides Function HandleExternalCommand(objectVerb As String, parametersArray() As String) As PerformResult
        BRDebug.EnterMethod()

        ' While connected to Azure storage every external command is refused, even one with an
        ' empty verb.
        If AzureStorage.IsConnected Then
            BRDebug.ExitMethod("failed, external commands not supported in Myriad Cloud")
            Return New PerformResult(PerformResult.ResultEnum.UnsupportedCommand, MyriadDatabaseCore6.My.Resources.FavouritesResources.CmdExternalCommandsAreNotSupportedInMyriadCloudText)
        End If

        If String.IsNullOrWhiteSpace(objectVerb) Then
            BRDebug.ExitMethod("failed, no Verb")
            Return New PerformResult(PerformResult.ResultEnum.Custom, MyriadPlayoutCore6.My.Resources.CommandResources.NoVerbText)
        End If

        Dim Command As ExternalCommandTypeEnum = Nothing
        ' The verb is matched ignoring case. A verb that does not parse leaves Command at its
        ' default zero value, which the Select below then handles like any other value.
        [Enum].TryParse(objectVerb, True, Command)

        ' Parameters are checked before the verb is dispatched, so an unknown verb with no
        ' parameters reports missing parameters.
        If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
            BRDebug.ExitMethod("failed, no parameters")
            Return New PerformResult(PerformResult.ResultEnum.MissingParameters, Localisation.My.Resources.GeneralResources.NoParametersText)
        End If

        Select Case Command
            Case ExternalCommandTypeEnum.Open, ExternalCommandTypeEnum.ExternalOpen
                ' Any missing link in this chain gives Nothing, which GetValueOrDefault turns into
                ' False. Open therefore runs only when the setting is present and True.
                Dim ExternalCommandsEnabled As Boolean? = My.Application?.MyriadDatabase?.DatabaseSettings?.Commands?.ExternalCommandsEnabled

                If Not ExternalCommandsEnabled.GetValueOrDefault() Then
                    BRDebug.ExitMethod("External.Open commands are not enabled")
                    Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandInfoResources.ExternalOpenCommandsAreNotEnabledText)
                End If

                Try
                    ' The first parameter is the file or program to open, the second its
                    ' arguments, and the third its window style.
                    Dim ProcessStartInfo As New ProcessStartInfo(parametersArray(0))

                    If parametersArray.Count >= 2 Then
                        ProcessStartInfo.Arguments = parametersArray(1)
                    End If

                    If parametersArray.Count >= 3 Then
                        Dim WindowStyle As ProcessWindowStyle = Nothing
                        ' This parse is case-sensitive. "Hidden" works, but "hidden" fails and
                        ' leaves Normal, the zero value.
                        [Enum].TryParse(parametersArray(2), WindowStyle)
                        ProcessStartInfo.WindowStyle = WindowStyle
                    End If

                    ' Using releases only the Process handle, and the started program keeps
                    ' running. A Nothing return is only logged, and success is still reported.
                    Using StartedProcess As Process = Process.Start(ProcessStartInfo)
                        If StartedProcess Is Nothing Then
                            BRDebug.Append("Process.Start didn't return an new process")
                        End If
                    End Using

                    BRDebug.ExitMethod("success")
                    Return New PerformResult(PerformResult.ResultEnum.Success, String.Format(Localisation.My.Resources.GeneralResources.OpenedValueText, parametersArray(0)))
                Catch ex As Exception
                    BRDebug.ExitMethod("Failed (exception): " & ex.Message)
                    Return New PerformResult(PerformResult.ResultEnum.Failed, ex.Message)
                End Try

            ' Any verb that does not parse as Open or ExternalOpen is answered with InvalidVerb,
            ' quoting the text the caller sent.
            Case Else
                BRDebug.ExitMethod("failed, unknown command")
                Return New PerformResult(PerformResult.ResultEnum.InvalidVerb, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.InvalidVerbColonText, objectVerb))

        End Select

    End Function

End Class
End Namespace
