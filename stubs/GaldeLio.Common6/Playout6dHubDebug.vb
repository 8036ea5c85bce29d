' Stand-in for the maker's GaldeLio.Common6 library, which no registry serves: the debug-log and
' metrics call shapes part 001's hub PlayoutManager and media API make (an entry or exit with only a message, a traced
' block, events tracked with or without properties, properties made from name/value pairs of any
' type), the database description's copy, the larger of two numbers (PLAYERS), a time kept in a range (media API). Debug
' lines are written plainly; events are written as debug lines.
Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6

    Partial Public Module ___BRDebug

        Public Sub EnterMethod(mode As DebugMode, Optional message As String = "", Optional method As String = "")
            Debug.WriteLine($"{mode}: > {method} {message}")
        End Sub

        Public Sub EnterMethod2(message As String, <CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"> {method} {message}")
        End Sub

        Public Sub ExitMethod2(message As String, <CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"< {method} {message}")
        End Sub

        ''' <summary>Logs the exit and hands back the value the method returns.</summary>
        Public Function ExitMethod(Of T)(value As T, message As String, <CallerMemberName> Optional method As String = "") As T
            Debug.WriteLine($"< {method} {message}")
            Return value
        End Function

    End Module

    ''' <summary>Writes an enter line now and an exit line when disposed.</summary>
    Public NotInheritable Class EnterExitTrace
        Implements IDisposable

        Private ReadOnly _Method As String

        Private Sub New(method As String)
            _Method = method
            Debug.WriteLine($"> {method}")
        End Sub

        Public Shared Function Create(<CallerMemberName> Optional method As String = "") As EnterExitTrace
            Return New EnterExitTrace(method)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Debug.WriteLine($"< {_Method}")
        End Sub

    End Class

    ''' <summary>Opens traced blocks for a debug area: Resolver.New(area, parameters) writes the enter line, disposing it the exit line.</summary>
    Public Class DebugScopeResolver

        Public Function [New](mode As DebugMode, Optional parameters As String = "", <CallerMemberName> Optional method As String = "") As IDisposable
            Return New DebugFunction(BRDebug, $"{mode}: {parameters}", method)
        End Function

    End Class

    Partial Public Class Metrics

        ''' <summary>Properties from name, value, name, value... (values written as text).</summary>
        Public Shared Function GetPropertiesFromPairsArray(ParamArray pairs() As Object) As Dictionary(Of String, String)
            Return GetPropertiesFromPairsArray(pairs.Select(Function(p) If(p Is Nothing, "", p.ToString)).ToArray)
        End Function

        Partial Public Class ObjectWatcher

            Public Sub TrackEvent(eventName As String, Optional properties As Dictionary(Of String, String) = Nothing)
                TrackEvent(eventName, properties, Nothing)
            End Sub

        End Class

    End Class

End Namespace

Namespace GaldeLio.Common6

    Partial Public Class DatabaseDescription
        Public Function GetCopy() As DatabaseDescription
            Return DirectCast(MemberwiseClone(), DatabaseDescription)
        End Function
    End Class

End Namespace

Namespace GaldeLio.Common6

    Partial Public Module ModGeneral
        ''' <summary>The time kept within low and high.</summary>
        Public Function ToRange(value As TimeSpan, low As TimeSpan, high As TimeSpan) As TimeSpan
            If value < low Then Return low
            If value > high Then Return high
            Return value
        End Function

        ''' <summary>The larger of two numbers.</summary>
        Public Function Max(first As Double, second As Double) As Double
            Return Math.Max(first, second)
        End Function
    End Module

End Namespace
