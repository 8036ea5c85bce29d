' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the debug-log and
' small number helpers as the remote edit server (part 005) calls them. They write plain debug
' lines (or do the arithmetic) for real.
Namespace GaldeLio.Common6

    Partial Public Module ___BRDebug

        Public Sub AppendException(level As Integer, ex As Exception)
            Debug.WriteLine($"Exception ({level}): {ex}")
        End Sub

        ''' <summary>False: method entry and exit are not traced.</summary>
        Public ReadOnly Property bDEBUG As Boolean = False

        Public Sub DebugInfo(<Runtime.CompilerServices.CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"Info: {method}")
        End Sub

        Public Sub DebugDetail(message As String)
            Debug.WriteLine($"Detail: {message}")
        End Sub

        Public Sub LogError(Optional ex As Exception = Nothing, Optional message As String = "", <Runtime.CompilerServices.CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"Error in {method}: {If(String.IsNullOrEmpty(message), Reason, message)} {ex?.Message}")
        End Sub

        ''' <summary>Why the caller is about to log an error (LogError writes it when given no message).</summary>
        Public Property Reason As String = ""

        ''' <summary>The method-scope logger the hub's pieces call EnterMethod/ExitMethod on.</summary>
        Public ReadOnly Property Methods As New DebugLogger

    End Module

    Partial Public Module ModGeneral

        ''' <summary>True when the two numbers lie within tolerance of each other.</summary>
        Public Function IsNumberNear(first As Double, second As Double, tolerance As Double) As Boolean
            Return Math.Abs(first - second) <= tolerance
        End Function

        Public Function Max(first As Long, second As Long) As Long
            Return Math.Max(first, second)
        End Function

    End Module

    Partial Public Module ___BRGeneral

        ''' <summary>A new, unused file name in the folder, with the extension.</summary>
        Public Function GetTempFilename(folder As String, extension As String) As String
            If String.IsNullOrEmpty(extension) Then extension = ".tmp"
            If Not extension.StartsWith(".") Then extension = "." & extension
            Return IO.Path.Combine(folder, Guid.NewGuid.ToString("N") & extension)
        End Function

    End Module

End Namespace

Namespace GaldeLio

    Partial Public Module XmlFn

        ''' <summary>The child element's text, or the default (which may be Nothing).</summary>
        Public Function ReadXmlValue(el As XElement, name As String, defaultValue As String) As String
            Return ReadXmlValue(Of String)(el, name, defaultValue)
        End Function

    End Module

End Namespace
