' Rejects every media item info view command by overriding the base processor's handler so it
' returns a Failed result with a not-supported message.
Imports GaldeLio.MyriadCore6.Logging
Imports GaldeLio.MyriadPlayoutCore6.Commands

Namespace Commands
    Partial Public Class Processor
        Inherits MyriadPlayoutCore6.Commands.ProcessorBase

        Public Overrides Function HandleMediaItemInfoViewCommand(objectVerb As String, parametersArray() As String) As MyriadPlayoutCore6.Commands.PerformResult
            EnterMethod()

            ' Pairs with EnterMethod and records the rejection reason before returning.
            ExitMethod("failed, not supported in this edition of Myriad")

            ' objectVerb and parametersArray are never read, so the result is the same for any
            ' input, including an empty or Nothing array.
            Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.NotSupportedInThisEditionMyriadText)

        End Function

    End Class
End Namespace
