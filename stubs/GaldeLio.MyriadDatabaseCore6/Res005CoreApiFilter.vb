' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the Web
' API filter part 005's Log and TaskManager actions carry, which sends the enum values of an action's
' answer as their names. Done for real with Json.NET's StringEnumConverter.
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Web.Http.Filters
Imports Newtonsoft.Json.Converters

Namespace GaldeLio.MyriadDatabaseCore6

    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Method, AllowMultiple:=False)>
    Public Class HttpActionResponseEnumAsStringAttribute
        Inherits ActionFilterAttribute

        Public Overrides Sub OnActionExecuted(context As HttpActionExecutedContext)
            Dim content = TryCast(context.Response?.Content, ObjectContent)
            If content Is Nothing Then Return
            Dim formatter As New JsonMediaTypeFormatter
            formatter.SerializerSettings.Converters.Add(New StringEnumConverter)
            context.Response.Content = New ObjectContent(content.ObjectType, content.Value, formatter)
        End Sub

    End Class

End Namespace
