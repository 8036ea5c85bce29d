' Runs playout commands on the playout engine held in _playoutEngine, for either command text with
' a caption or a MediaItem, and wraps every outcome in a PerformResult. Both methods follow the
' same path: they open a DebugMode trace, run the synchronous engine call inside Task.Run, and
' turn a missing engine or a thrown exception into a failed result. A failed result is then
' reported as a Playout event to the directory, and the exit is logged before returning. The
' callers see failures only through PerformResult, never as an exception from the engine call.
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Commands
Imports GaldeLio.MyriadCore6.Editing
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands


Namespace Commands

    ''' <summary>
    ''' Partial class for command processing in Processor class
    ''' </summary>
    ''' <remarks></remarks>
    Partial Public Class Processor
        Inherits ProcessorBase

        'Partial class to deal with commands

#Region "Command processing"

        ' Override PerformCommandAsync to process playout commands
        Public Overrides Async Function PerformCommandAsync(commandText As String, commandCaption As String, source As ProcessorBase.CommandSourceEnum, sourceReference As Integer) As Task(Of PerformResult)

            ' The Using block scopes the debug trace for the whole method, and Nothing for the
            ' text or caption is logged as an empty string.
            Using DebugMode.EnterMethod("commandText: {0}, commandCaption:{1}, source:{2}, sourceReference:{3} ", If(commandText, ""), If(commandCaption, ""), source.ToString, sourceReference.ToString)

                'Create a command task
                Append("Creating command task")
                ' Task.Run moves the synchronous engine call off the caller's thread, and every
                ' branch of the lambda returns a PerformResult, so awaiting it yields a result
                ' rather than an exception.
                Dim result As PerformResult = Await Task.Run(Function()
                                                                 'Creating new task so add try/catch
                                                                 Try
                                                                     'Current internal solution
                                                                     If _playoutEngine IsNot Nothing Then
                                                                         ' The engine field is read when the task runs, not
                                                                         ' when the method is entered.
                                                                         Return _playoutEngine.PerformCommand(commandText, commandCaption, source, sourceReference)
                                                                     Else
                                                                         ' With no engine the result is a failure, and it
                                                                         ' still goes through the directory reporting below.
                                                                         Return New PerformResult(False, "Playout engine not implemented correctly")
                                                                     End If
                                                                 Catch ex As Exception
                                                                     ' Any exception from the engine becomes a failed
                                                                     ' result, with ex.ToStringIfDebug supplying the
                                                                     ' detail text.
                                                                     Return PerformResult.Failed("PerformCommand called with exception {0}", ex.ToStringIfDebug)
                                                                 End Try
                                                             End Function)

                ' Add critical errors to directory
                If Not result.IsSuccess Then
                    ' Only failures are reported, using the result message or an empty string, and
                    ' the null-conditional skips the report when My.Application is Nothing.
                    My.Application?.AddEventToDirectoryAsync(New EventItem(Directory6.WorkflowEnum.Generic, Directory6.FunctionEnum.Playout, If(result.ResultMessage, "")))
                End If

                DebugMode.ExitMethod("Result:", result.ToString)
                Return result
            End Using

        End Function


        ' Override PerformMediaItemCommandAsync to process playout commands
        Public Overrides Async Function PerformMediaItemCommandAsync(item As MediaItem, source As ProcessorBase.CommandSourceEnum, sourceReference As Integer) As Task(Of PerformResult)

            ' This follows the same flow as PerformCommandAsync, and a Nothing item is logged as
            ' empty text but is still passed to the engine unchanged.
            Using DebugMode.EnterMethod("commandText: {0}, source:{1}, sourceReference:{2} ", If(item?.ToString, ""), source.ToString, sourceReference.ToString)

                'Create a command task
                Append("Creating command task")
                Dim result As PerformResult = Await Task.Run(Function()
                                                                 'Creating new task so add try/catch
                                                                 Try
                                                                     'Current internal solution
                                                                     If _playoutEngine IsNot Nothing Then
                                                                         Return _playoutEngine.PerformMediaItemCommand(item, source, sourceReference)
                                                                     Else
                                                                         ' This is the same failure as in PerformCommandAsync
                                                                         ' when no engine is set.
                                                                         Return New PerformResult(False, "Playout engine not implemented correctly")
                                                                     End If
                                                                 Catch ex As Exception
                                                                     Return PerformResult.Failed("PerformMediaItemCommand called with exception {0}", ex.ToStringIfDebug)
                                                                 End Try
                                                             End Function)

                If Not result.IsSuccess Then
                    ' Unlike the text path, the event message comes from a resource format string
                    ' filled with the item summary and the result message, and item?.Summary gives
                    ' Nothing when item is Nothing.
                    My.Application?.AddEventToDirectoryAsync(New EventItem(Directory6.WorkflowEnum.Generic, Directory6.FunctionEnum.Playout, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ValueFailedColonText, item?.Summary, result.ResultMessage)))
                End If

                DebugMode.ExitMethod("Result:", result.ToString)
                ' The result is returned as produced by the task, because the directory reporting
                ' does not alter it.
                Return result
            End Using

        End Function


#End Region

    End Class

End Namespace
