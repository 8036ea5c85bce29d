Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.Common6

Namespace Commands
Partial Public Class Processor
    Inherits ProcessorBase

    ''' <summary>
    ''' Always reports NotApplicable whatever the verb or parameters, putting the verb into the
    ''' localised message; parametersArray is never read.
    ''' </summary>
    Public Overrides Function HandleLayoutsCommand(objectVerb As String, parametersArray() As String) As PerformResult
        BRDebug.EnterMethod()
        Return New PerformResult(PerformResult.ResultEnum.NotApplicable, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.LayoutManagerNotAvailableInThisApplicationColonText, objectVerb))

    End Function

End Class
End Namespace
