Imports GaldeLio.Common6
Imports GaldeLio.MyriadPlayoutCore6.Commands

Namespace Commands
    Partial Public Class Processor
        Inherits ProcessorBase

        ''' <summary>
        ''' Rejects every segment edit view command without reading the verb or parameters, so
        ''' callers always get NotImplemented.
        ''' </summary>
        Public Overrides Function HandleSegEditViewCommand(objectVerb As String, parametersArray() As String) As PerformResult
            ' Passed to both EnterMethod and ExitMethod so the entry and the failure message are
            ' traced at the same level.
            Const DebugThis As DebugMode = DebugMode.Dump
            EnterMethod(DebugThis)
            'For the MyriadPlayout6d - just return not supported
            ExitMethod(DebugThis, "failed, not supported in this edition of Myriad")
            ' The message text comes from the core library's command resources.
            Return New PerformResult(PerformResult.ResultEnum.NotImplemented, MyriadPlayoutCore6.My.Resources.CommandResources.NotSupportedInThisEditionMyriadText)
        End Function

    End Class
End Namespace
