Imports System.Runtime.CompilerServices
Imports System.Xml.Linq
Imports GaldeLio.Common6

' The shared debug calls this part makes in forms the shared modules do not take
' (BRDebug.EnterMethod(), EnterMethod(name, am5:=True)) and the shared helpers it calls as extensions (item.HasItems, time.RoundUpToSecond,
' date.ToFixedFormat, length.RoundUpToMillisecond, value.ToXElement, text.ToXElementCData). They hand over to the shared ModGeneral and
' general helpers, so this part's calls bind here without changing those modules for other parts.
Friend Module OcpExtensions

    <Extension>
    Friend Sub EnterMethod(logger As DebugLogger, Optional message As String = "")
        ___BRDebug.EnterMethod(message)
    End Sub

    <Extension>
    Friend Sub ExitMethod(logger As DebugLogger)
        ___BRDebug.ExitMethod()
    End Sub

    ' The station's entry, exit and message lines, with the flag its calls name am5.
    Friend Sub EnterMethod(message As String, am5 As Boolean)
        ___BRDebug.EnterMethod(message)
    End Sub

    Friend Sub ExitMethod(message As String, am5 As Boolean)
        ___BRDebug.ExitMethod(message)
    End Sub

    Friend Sub Append(message As String, am5 As Boolean)
        ___BRDebug.Append(message)
    End Sub

    Friend Sub Append(message As String, mode As DebugMode, indent As DebugIndent)
        ___BRDebug.Append(message, mode, indent)
    End Sub

    <Extension>
    Friend Function HasItems(Of T)(items As List(Of T)) As Boolean
        Return items IsNot Nothing AndAlso items.Count > 0
    End Function

    Friend Function HasItems(items As IEnumerable) As Boolean
        Return ModGeneral.HasItems(items)
    End Function

    <Extension>
    Friend Function RoundUpToSecond(value As Date) As Date
        Return ModGeneral.RoundUpToSecond(value)
    End Function

    Friend Function RoundUpToSecond(value As TimeSpan) As TimeSpan
        Return ModGeneral.RoundUpToSecond(value)
    End Function

    ''' <summary>The length rounded up to the next whole millisecond.</summary>
    <Extension>
    Friend Function RoundUpToMillisecond(value As TimeSpan) As TimeSpan
        Dim remainder = value.Ticks Mod TimeSpan.TicksPerMillisecond
        Return If(remainder = 0, value, TimeSpan.FromTicks(value.Ticks - remainder + TimeSpan.TicksPerMillisecond))
    End Function

    <Extension>
    Friend Function ToFixedFormat(value As Date, format As DateFormatEnum) As String
        Return ModGeneral.ToFixedFormat(value, format)
    End Function

    <Extension>
    Friend Function ToXElement(Of T)(value As T, name As String) As XElement
        Return XmlFn.ToXElement(value, name)
    End Function

    ''' <summary>An element holding the text as a CDATA section.</summary>
    <Extension>
    Friend Function ToXElementCData(value As String, name As String) As XElement
        Return XmlFn.ToXElementCData(value, name)
    End Function

End Module
