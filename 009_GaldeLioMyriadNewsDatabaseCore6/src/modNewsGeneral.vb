' Shared helpers for the news database layer: decoding brace escapes in text fields, fixed-width
' padding, splitting an integer into bytes, converting priority codes to and from XML, trimming
' empty HTML elements, reading a configuration title and totalling story audio length. Most
' functions stand alone. FillCategoriesFromDataTableEx calls itself to build a category tree.
' TrimHtmlElements relies on BR_AUDIO_TAG to carry audio markers through the HTML parser.
' ToXElement and ReadNewsPriorityCodeFromXElement use the same child element names, so a code
' written by one can be read back by the other.
Imports Newtonsoft.Json
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadDatabaseCore6.News.Database.Search
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.Multimedia6.Enums.SyxBasic

Module modNewsGeneral

    Public Const TwitterConsumerKey = "YOUR_TWITTER_CONSUMER_KEY"
    Public Const TwitterConsumerKeySecret = "YOUR_TWITTER_CONSUMER_SECRET"

    Public Const NEWS_CRYPTO_PASSWORD As String = "PASSWORD_PLACEHOLDER"
    Public Const NEWS_CRYPTO_SALT As String = "SALT_PLACEHOLDER"
    Public Const NEWS_CRYPTO_IV As String = "IV_PLACEHOLDER16"
    Public Const CryptoKeySize As Integer = 256
    Public Const CryptoIterations As Integer = 2

    ''' <summary>
    ''' Plain-text token that stands in for audio markers while TrimHtmlElements parses HTML; every
    ''' occurrence in the output is turned back into an escaped audio marker, so it must not appear
    ''' in real story text.
    ''' </summary>
    Private Const BR_AUDIO_TAG As String = "##BR_AUDIO_TAG##"

    ''' <summary>
    ''' Replaces each escape made of a brace, a hex digit, one more character and a brace with the
    ''' character whose code is that two-character hex value, so "A{41}B" becomes "AAB". A brace
    ''' that does not start such a pattern is removed together with the three characters after it.
    ''' The loop repeats until no brace remains.
    ''' </summary>
    Public Function ProcessTextFieldChars(source As String) As String
        Dim pos As Long, hex As String

        Do
            pos = InStr(source, "{")
            If pos > 0 Then
                If Mid(source, pos, 4) Like "{[0123456789ABCDEF]?}" Then
                    hex = "&H" & Mid(source, pos + 1, 2)
                    source = Left(source, pos - 1) & Chr(Val(hex)) & Mid(source, pos + 4)
                Else
                    source = Left(source, pos - 1) & Mid(source, pos + 4)
                End If
            End If
        Loop While pos <> 0

        ProcessTextFieldChars = source
    End Function

    ''' <summary>
    ''' Pads with padChar or truncates so the result is exactly requiredLength characters: "AB", 4,
    ''' "*" gives "AB**" and "ABCDE", 3 gives "ABC". A zero or negative length returns an empty
    ''' string.
    ''' </summary>
    Public Function MakeLength(str As String, requiredLength As Integer, padChar As Char) As String
        MakeLength = ""
        If requiredLength = 0 Then
            MakeLength = String.Empty
            Exit Function
        ElseIf requiredLength > 0 Then
            If str.Length < requiredLength Then
                MakeLength = str & StrDup(requiredLength - str.Length, padChar)
            ElseIf str.Length = requiredLength Then
                MakeLength = str
            Else
                MakeLength = str.Substring(0, requiredLength)
            End If
        Else
            Exit Function
        End If

    End Function

    ''' <summary>
    ''' Recursively builds the category tree below root from a flat table in which each row names
    ''' its parent through ParentItemNumber. Children are added in SortKey order, then each child is
    ''' filled in turn at one deeper indent level. The rows must form a tree, because a parent
    ''' reference that loops back would recurse without end.
    ''' </summary>
    Public Sub FillCategoriesFromDataTableEx(dt As DataTable, ByRef root As News.Database.Category, indentLevel As Integer, sortChildren As Boolean)
        Dim row As DataRow, category As News.Database.Category
        Dim parentReference As Integer = root.Reference

        For Each row In (From d As DataRow In dt.Rows
                         Where d("ParentItemNumber") = parentReference).OrderBy(Function(d) d("SortKey")).ToList
            category = New News.Database.Category
            category.Reference = row("ItemNumber")
            category.ParentReference = row("ParentItemNumber")
            category.ParentCategory = root.Reference
            category.SortKey = row("SortKey")
            ' Appending an empty string turns a database null into an empty description.
            category.Description = row("Description") & ""
            category.BackColour = row("BackColour")
            category.ForeColour = row("ForeColour")
            category.KillHours = Val(row("KillHours"))
            category.UserLong = Val(row("UserLong"))
            category.WriteToScriptFile = DatabaseMethods.SafeItem(row, "WriteToScriptFile", False) <> 0
            category.ArchiveHours = Val(row("ArchiveHours"))
            category.IndentLevel = indentLevel
            category.IconReference = row("IconReference") & ""
            category.IsEdited = False
            root.Categories.Add(category)

            ' When the parent's SortKey is 1, its children are re-sorted by description, ignoring
            ' case, after each addition, replacing the SortKey order.
            If root.SortKey = 1 Then
                Dim temp As List(Of News.Database.Category)
                temp = root.Categories.ToList

                temp.Sort(Function(a As News.Database.Category, b As News.Database.Category) _
                String.Compare(a.Description, b.Description, True))
                root.Categories = temp
            End If
        Next

        For Each r In root.Categories
            FillCategoriesFromDataTableEx(dt, r, indentLevel + 1, r.SortKey <> 0)
        Next

        root.IsEdited = False
    End Sub

    ''' <summary>
    ''' B1 to B4 return the bytes of an integer from least to most significant, so &amp;H12345678
    ''' gives &amp;H78, &amp;H56, &amp;H34 and &amp;H12. Masking with &amp;HFF keeps CByte in range
    ''' even for negative values.
    ''' </summary>
    Public Function B1(value As Integer) As Byte
        Return CByte(value And &HFF)
    End Function


    Public Function B2(value As Integer) As Byte
        Return CByte((value >> 8) And &HFF)
    End Function


    Public Function B3(value As Integer) As Byte
        Return CByte((value >> 16) And &HFF)
    End Function


    Public Function B4(value As Integer) As Byte
        Return CByte((value >> 24) And &HFF)
    End Function

    ''' <summary>
    ''' Writes the code as a priorityReference child and a CDATA text child, the names
    ''' ReadNewsPriorityCodeFromXElement looks for.
    ''' </summary>
    Public Function ToXElement(code As NewsPriorityCode, name As String) As XElement
        'Create the element
        ToXElement = New XElement(XName.Get(name))

        'generate all data fields for element
        ToXElement.Add(XmlFn.ToXElement(code.PriorityReference, "priorityReference"))
        ToXElement.Add(XmlFn.ToXElementCData(code.TextToMatch, "text"))
    End Function

    ''' <summary>
    ''' Returns Nothing for a null element; otherwise missing children take the defaults 0 and empty
    ''' text passed to ReadSettingFromXml.
    ''' </summary>
    Public Function ReadNewsPriorityCodeFromXElement(el As XElement) As NewsPriorityCode
        'Set function to default state
        ReadNewsPriorityCodeFromXElement = Nothing

        'Validate Element Parameter
        If el Is Nothing Then
            Exit Function
        End If

        '... and set function to valid state
        ReadNewsPriorityCodeFromXElement = New NewsPriorityCode()

        'Read all elements 
        ReadNewsPriorityCodeFromXElement.PriorityReference = XmlFn.ReadSettingFromXml(Of Integer)(el, "priorityReference", 0)
        ReadNewsPriorityCodeFromXElement.TextToMatch = XmlFn.ReadSettingFromXml(el, "text", "")

        'Done
        Exit Function
    End Function

    ''' <summary>
    ''' Removes blank elements of the given name from the start and end of the HTML, e.g.
    ''' "&lt;p&gt;&lt;/p&gt;&lt;p&gt;Hi&lt;/p&gt;&lt;p&gt; &lt;/p&gt;" with "p" and both flags gives
    ''' "&lt;p&gt;Hi&lt;/p&gt;". An element is blank only when both its text and inner markup are
    ''' whitespace, so one holding an image is kept. The input comes back unchanged when it is
    ''' blank, holds no such element, or an exception is logged.
    ''' </summary>
    Public Function TrimHtmlElements(doc As HtmlAgilityPack.HtmlDocument, html As String, elementName As String, stripLeading As Boolean, stripTrailing As Boolean) As String
        Using x = New EnterExit(GaldeLio.Common6.DebugMode.Trace)
            TrimHtmlElements = html

            Try

                If String.IsNullOrWhiteSpace(html) Then
                    Debug.Print("Html is empty")
                    Exit Function
                End If

                If doc Is Nothing Then
                    doc = New HtmlAgilityPack.HtmlDocument()

                End If

                doc.OptionCheckSyntax = False
                ' Audio markers are swapped for a plain-text token so the parser does not treat
                ' them as elements. They come back escaped, as "&lt;AUDIO&gt;".
                html = Replace(html, "<AUDIO>", BR_AUDIO_TAG,,, vbTextCompare)
                ' Both forms map to the same token and are restored in the escaped form, so a raw
                ' marker comes back escaped.
                html = Replace(html, "&lt;AUDIO&gt;", BR_AUDIO_TAG,,, vbTextCompare)
                doc.LoadHtml(html)

                If doc.DocumentNode Is Nothing Then
                    Debug.Print("Html Body is empty")
                    Exit Function
                End If

                ' Obtain the requested elements
                Dim elements = From el In doc.DocumentNode.DescendantsAndSelf(elementName)
                               Where el.NodeType = HtmlAgilityPack.HtmlNodeType.Element

                If elements.Any = False Then
                    Debug.Print($"No <{elementName}> elements in Body")
                    Exit Function
                End If

                ' Nodes are only collected during the scans, because elements is a deferred query
                ' and removing nodes while indexing into it would shift later positions.
                Dim remCommentEls As New List(Of HtmlAgilityPack.HtmlNode)

                ' - Strip leading empty elements                             -
                If stripLeading Then
                    For i = 0 To elements.Count - 1
                        If String.IsNullOrWhiteSpace(elements(i).InnerText) AndAlso String.IsNullOrWhiteSpace(elements(i).InnerHtml) Then
                            Debug.Print($"Removing <{elementName}> element at position {elements(i).InnerStartIndex}", DebugMode.Details_All)
                            remCommentEls.Add(elements(i))
                        Else
                            Exit For
                        End If
                    Next
                End If

                ' - Strip trailing empty elements                            -
                If stripTrailing Then
                    ' Skips the backward scan when the forward one already took every element.
                    If remCommentEls.Count < elements.Count Then
                        For i = elements.Count - 1 To 0 Step -1
                            If String.IsNullOrWhiteSpace(elements(i).InnerText) AndAlso String.IsNullOrWhiteSpace(elements(i).InnerHtml) Then
                                Debug.Print($"Removing <{elementName}> element at position {elements(i).InnerStartIndex}", DebugMode.Details_All)
                                remCommentEls.Add(elements(i))
                            Else
                                Exit For
                            End If
                        Next
                    End If
                End If

                remCommentEls = remCommentEls.Distinct().ToList()

                ' - Remove empty elements                                    -
                For Each node In remCommentEls

                    If node.ParentNode IsNot Nothing Then
                        node.ParentNode.RemoveChild(node)
                    Else
                        doc.DocumentNode.Descendants().ToList().Remove(node)
                    End If
                Next

                TrimHtmlElements = doc.DocumentNode.InnerHtml
                TrimHtmlElements = Replace(TrimHtmlElements, BR_AUDIO_TAG, "&lt;AUDIO&gt;",,, vbTextCompare)
            Catch ex As Exception
                AppendException(ex)

            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns the text of the first title under a configuration element of the newsSource root. A
    ''' missing file, unreadable XML or a root with another name all end in the empty catch and
    ''' leave defaultValue.
    ''' </summary>
    Public Function GetConfigNameFromFile(file As String, ByVal defaultValue As String) As String
        GetConfigNameFromFile = defaultValue

        Try
            ' - Load XDocument                                           -

            Dim xmlTitle = XDocument.Load(file). _
                           Element("newsSource").Descendants(XName.Get("configuration")). _
                           Descendants(XName.Get("title")).FirstOrDefault()

            If xmlTitle IsNot Nothing Then
                GetConfigNameFromFile = xmlTitle.Value
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Sums the extro lengths of the attachments the media store returns, so extros of 3 s and 4.5
    ''' s give 7.5 s, and items without a length add nothing. A null story or store, a story without
    ''' attachments or a null response gives zero.
    ''' </summary>
    Public Async Function GetStoryAudioDurationAsync(story As Stories.Story, media As GaldeLio.MyriadDatabaseCore6.MyriadMedia) As Task(Of TimeSpan)
        If media Is Nothing OrElse story Is Nothing Then Return TimeSpan.Zero

        Dim audioDuration As TimeSpan = TimeSpan.Zero

        Dim mediaItems = (From mi In story.MediaAttachments
            Select mi.MediaId).ToList()

        If mediaItems.Any = False Then Return audioDuration

        Dim data = Await media.ReadItemsAsync(mediaItems, 0, False, GaldeLio.MyriadCore6.MediaItemAdditionalInfoEnum.None)

        If data Is Nothing Then Return audioDuration

        For i = 0 To data.Result.Count - 1
            Dim j = 0
            For j = 0 To story.MediaAttachments.Count - 1
                If data.Result(i).MediaId = story.MediaAttachments(j).MediaId Then Exit For
            Next

            If data.Result(i).Extro.HasLength Then
                audioDuration = audioDuration.Add(data.Result(i).Extro.Length)
            End If

        Next

        Return audioDuration
    End Function

End Module
