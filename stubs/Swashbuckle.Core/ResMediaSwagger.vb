' Stand-in for Swashbuckle.Core (not served by any registry here): the operation filter and the
' Swagger document parts that part 005's media controller fills in for its upload actions. Plain
' data; no document is served.
Imports System.Web.Http.Description

Namespace Swashbuckle.Swagger

    Public Interface IOperationFilter
        Sub Apply(operation As Operation, schemaRegistry As SchemaRegistry, apiDescription As ApiDescription)
    End Interface

    Public Class Operation
        Public Property operationId As String
        Public Property consumes As IList(Of String)
        Public Property parameters As IList(Of Parameter)
    End Class

    Public Class Parameter
        Public Property name As String
        Public Property type As String
        Public Property [in] As String
        Public Property required As Boolean?
    End Class

    Public Class SchemaRegistry
    End Class

End Namespace
