' Stand-in for the maker's GaldeLio.Directory6 library (not served by any registry): the workflow
' and function an event the playout engine daemon (part 001) records in the directory belongs to.
Namespace GaldeLio.Directory6

    Public Enum WorkflowEnum
        Generic = 0
    End Enum

    Public Enum FunctionEnum
        Generic = 0
        Playout = 1
    End Enum

    Partial Public Class EventItem

        Public Property Workflow As WorkflowEnum
        Public Property [Function] As FunctionEnum

        Public Sub New(workflow As WorkflowEnum, [function] As FunctionEnum, description As String)
            Me.Workflow = workflow
            Me.Function = [function]
            Me.Description = If(description, "")
        End Sub

    End Class

End Namespace
