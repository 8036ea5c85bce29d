' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the JSON, file and
' text helpers that part 005's media Web API (MediaController: updates, downloads, uploads, previews,
' transport files) calls. They do their work for real.
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json.Linq

Namespace GaldeLio.Common6

    Public Module Res005MediaApiJsonExtensions

        ''' <summary>Whether the JSON object holds a field of that name (any case, as Json.NET binds fields), whatever its value, null too.</summary>
        <Extension>
        Public Function JsonFieldExists(json As JObject, fieldName As String) As Boolean
            Return json IsNot Nothing AndAlso json.Property(fieldName, StringComparison.OrdinalIgnoreCase) IsNot Nothing
        End Function

    End Module

End Namespace
