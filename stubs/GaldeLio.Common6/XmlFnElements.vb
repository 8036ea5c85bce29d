' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the XML element
' helpers that part 004 (the auto-importer) calls in the forms it uses: with an XName, and as an
' extension of XElement. They do their plain work for real.
Imports System.Runtime.CompilerServices
Imports System.Xml.Linq

Namespace GaldeLio

    Partial Public Module XmlFn

        ''' <summary>The first child element of that name, added when there is none.</summary>
        <Extension>
        Public Function GetOrCreateElement(parent As XElement, name As String) As XElement
            Return GetOrCreateElement(parent, XName.Get(name))
        End Function

        ''' <summary>An element holding the text as a CDATA section.</summary>
        Public Function ToXElementCData(value As String, name As XName) As XElement
            Return New XElement(name, New XCData(If(value, "")))
        End Function

    End Module

End Namespace
