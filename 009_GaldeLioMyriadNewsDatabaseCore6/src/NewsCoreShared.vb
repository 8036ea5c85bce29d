''' <summary>
''' Constants and helpers the legacy database code shares: the description of a category tree's
''' hidden root and the HTML trimming of modNewsGeneral.
''' </summary>
Public NotInheritable Class NewsCoreShared

    ''' <summary>Description of the invisible root that a category tree hangs from.</summary>
    Public Const ROOT_CATEGORY_DESC As String = "##!##CATROOT##!##"

    Public Shared Function TrimHtmlElements(doc As HtmlAgilityPack.HtmlDocument, html As String, elementName As String, stripLeading As Boolean, stripTrailing As Boolean) As String
        Return modNewsGeneral.TrimHtmlElements(doc, html, elementName, stripLeading, stripTrailing)
    End Function

End Class
