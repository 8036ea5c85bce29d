' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the debug-log
' module's calls with the debug level's type given and the calling class and method named, as
' part 001's STATION command piece makes them. They write plain debug lines and nothing more.
Namespace GaldeLio.Common6

    Partial Public Module ___BRDebug

        Public Sub EnterMethod(Of TLevel)(level As TLevel, thisClass As Object, method As String)
            Debug.WriteLine($"{level}: > {thisClass}.{method}")
        End Sub

        Public Sub ExitMethod(Of TLevel)(level As TLevel, message As String, thisClass As Object, method As String)
            Debug.WriteLine($"{level}: < {thisClass}.{method} {message}")
        End Sub

        Public Sub ExitMethod(Of TLevel, TValue)(level As TLevel, value As TValue, thisClass As Object, method As String)
            Debug.WriteLine($"{level}: < {thisClass}.{method} {value}")
        End Sub

    End Module

End Namespace
