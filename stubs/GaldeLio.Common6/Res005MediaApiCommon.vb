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

Namespace GaldeLio.Common6

    Partial Public Class ProgressClass
        Public Class CurrentProgressChangedEventArgs
            Inherits EventArgs
            ''' <summary>The progress reached, 0 to 100.</summary>
            Public Property CurrentProgress As Double
        End Class

        ''' <summary>Raised by whoever reports the work's progress (ReportCurrentProgress).</summary>
        Public Event CurrentProgressChangedEvent(sender As Object, e As CurrentProgressChangedEventArgs)

        Public Sub ReportCurrentProgress(progress As Double)
            RaiseEvent CurrentProgressChangedEvent(Me, New CurrentProgressChangedEventArgs With {.CurrentProgress = progress})
        End Sub
    End Class

End Namespace

Namespace GaldeLio.Common6

    Partial Public Module ___BRDebug
        ''' <summary>A method's entry or exit with the message left out, as part 005's MediaController.3 writes it ("mode, , method"); the mode is taken as a nullable one so that every call the other forms fit keeps its form.</summary>
        Public Sub EnterMethod2(mode As DebugMode?, Optional message As String = "", Optional method As String = "", Optional context As Object = Nothing)
            Debug.WriteLine($"{mode}: > {method} {message}")
        End Sub

        Public Sub ExitMethod2(mode As DebugMode?, Optional message As String = "", Optional method As String = "", Optional context As Object = Nothing)
            Debug.WriteLine($"{mode}: < {method} {message}")
        End Sub
    End Module

End Namespace
