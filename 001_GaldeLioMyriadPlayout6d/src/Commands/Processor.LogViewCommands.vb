' Turns away every log-view command in this edition: the override logs entry and exit through the
' debug helper, then returns a failed result with a resource message.
Imports GaldeLio.Common6

Namespace Commands
 Partial Public Class Processor
  Inherits GaldeLio.MyriadPlayoutCore6.Commands.ProcessorBase

  ''' <summary>
  ''' Neither argument is read, so any verb, even null or empty, fails the same way.
  ''' </summary>
  Public Overrides Function HandleLogViewCommand(ByVal objectVerb As String, ByVal parametersArray() As String) As GaldeLio.MyriadPlayoutCore6.Commands.PerformResult
    ___BRDebug.EnterMethod2(DebugMode.Commands, "", "HandleLogViewCommand", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\LogViewCommands.vb", 255)
    ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, not supported in this edition of Myriad", "HandleLogViewCommand", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\LogViewCommands.vb", 257)
    Return New GaldeLio.MyriadPlayoutCore6.Commands.PerformResult(GaldeLio.MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.Failed, My.Resources.CommandResources.NotSupportedInThisEditionMyriadText)
  End Function

 End Class
End Namespace
