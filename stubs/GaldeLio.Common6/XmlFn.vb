' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): its XML setting
' helpers, module GaldeLio.XmlFn (parts import it as such, or reach it from their GaldeLio.*
' namespaces). They read an element (by name or "a/b" path, from an element or a document's root)
' or an attribute as a typed value and write values as elements, doing the work for real.
Imports System.Globalization
Imports System.Xml.Linq

Namespace GaldeLio

    Partial Public Module XmlFn

        ''' <summary>
        ''' The text at <paramref name="path"/> (a child name, or "a/b/c" with "./" allowed; taken from the root element
        ''' of a document) converted to T, or <paramref name="defaultValue"/> when absent or not convertible.
        ''' </summary>
        Public Function ReadSettingFromXml(Of T)(node As XContainer, path As String, defaultValue As T) As T
            Dim current As XElement = If(TypeOf node Is XDocument, DirectCast(node, XDocument).Root, TryCast(node, XElement))
            If current Is Nothing OrElse String.IsNullOrEmpty(path) Then Return defaultValue
            For Each name In path.Split("/"c).Where(Function(n) n <> "." AndAlso n <> "")
                current = current.Element(XName.Get(name))
                If current Is Nothing Then Return defaultValue
            Next
            Return ConvertText(current.Value, defaultValue)
        End Function

        ''' <summary>The text at the path, or "" when absent.</summary>
        Public Function ReadSettingFromXml(node As XContainer, path As String) As String
            Return ReadSettingFromXml(node, path, "")
        End Function

        Public Function ReadSettingFromXml(el As XElement, name As String, defaultValue As String) As String
            Return ReadSettingFromXml(Of String)(el, name, defaultValue)
        End Function

        ''' <summary>The child element's text converted to T, or the default.</summary>
        Public Function ReadXmlValue(Of T)(el As XElement, name As String, defaultValue As T) As T
            Return ReadSettingFromXml(el, name, defaultValue)
        End Function

        ''' <summary>The attribute's text converted to T, or defaultValue.</summary>
        Public Function ReadAttribute(Of T)(el As XElement, name As String, defaultValue As T) As T
            Dim att = el?.Attribute(XName.Get(name))
            If att Is Nothing Then Return defaultValue
            Return ConvertText(att.Value, defaultValue)
        End Function

        ''' <summary>The first child element of that name, added when there is none.</summary>
        Public Function GetOrCreateElement(parent As XElement, name As XName) As XElement
            Dim result = parent.Element(name)
            If result Is Nothing Then
                result = New XElement(name)
                parent.Add(result)
            End If
            Return result
        End Function

        ''' <summary>An element holding the value as text (booleans as true/false, enums by member name, numbers invariant).</summary>
        Public Function ToXElement(value As Object, name As String) As XElement
            Return New XElement(XName.Get(name), If(value Is Nothing, "", ToText(value)))
        End Function

        Public Function ToXElementCData(value As String, name As String) As XElement
            Return New XElement(XName.Get(name), New XCData(If(value, "")))
        End Function

        Private Function ToText(value As Object) As String
            If TypeOf value Is Boolean Then Return If(CBool(value), "true", "false")
            If TypeOf value Is IFormattable Then Return DirectCast(value, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
            Return value.ToString
        End Function

        Private Function ConvertText(Of T)(text As String, defaultValue As T) As T
            Try
                Dim target = GetType(T)
                If target Is GetType(String) Then Return CType(CObj(text), T)
                If target.IsEnum Then Return CType([Enum].Parse(target, text.Trim, True), T)
                If target Is GetType(Boolean) Then
                    Dim b As Boolean
                    If Boolean.TryParse(text.Trim, b) Then Return CType(CObj(b), T)
                    Return CType(CObj(text.Trim = "1"), T)
                End If
                Return CType(Convert.ChangeType(text.Trim, target, CultureInfo.InvariantCulture), T)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is OverflowException
                Return defaultValue
            End Try
        End Function

    End Module

End Namespace
