' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): text helpers,
' a settings-table reader and a NewsML reader that part 009 (the news library) uses. They do
' their work for real.
Imports System.Data
Imports System.Runtime.CompilerServices
Imports System.Xml.Linq

Namespace GaldeLio.Common6

    Public Module NewsStringExtensions

        ''' <summary>String.Contains with a comparison (as newer .NET has it).</summary>
        <Extension>
        Public Function Contains(text As String, value As String, comparison As StringComparison) As Boolean
            If text Is Nothing OrElse value Is Nothing Then Return False
            Return text.IndexOf(value, comparison) >= 0
        End Function

        <Extension>
        Public Function EqualsIgnoreCase(text As String, other As String) As Boolean
            Return String.Equals(text, other, StringComparison.OrdinalIgnoreCase)
        End Function

    End Module

    Partial Public Module ModGeneral

        ''' <summary>The time rounded up to the next whole second (unchanged when already whole).</summary>
        Public Function RoundUpToSecond(value As Date) As Date
            Dim extra = value.Ticks Mod TimeSpan.TicksPerSecond
            Return If(extra = 0, value, value.AddTicks(TimeSpan.TicksPerSecond - extra))
        End Function

    End Module

    Partial Public Module DatabaseMethods

        ''' <summary>Writes a number to the [DatabaseSettings] row named itemName (added when missing).</summary>
        Public Function WriteNumericSettingToDatabase(conn As SqlClient.SqlConnection, itemName As String, value As Double) As Boolean
            Return WriteDatabaseSetting(conn, itemName, "[NumericValue]", value)
        End Function

        ''' <summary>Writes text to the [DatabaseSettings] row named itemName (added when missing).</summary>
        Public Function WriteStringSettingToDatabase(conn As SqlClient.SqlConnection, itemName As String, value As String) As Boolean
            Return WriteDatabaseSetting(conn, itemName, "[StringValue]", If(value, ""))
        End Function

        Private Function WriteDatabaseSetting(conn As SqlClient.SqlConnection, itemName As String, column As String, value As Object) As Boolean
            Using cmd As New SqlClient.SqlCommand($"UPDATE [DatabaseSettings] SET {column}=@value WHERE [Item]=@item", conn)
                cmd.Parameters.AddWithValue("@item", itemName)
                cmd.Parameters.AddWithValue("@value", value)
                If cmd.ExecuteNonQuery() > 0 Then Return True
            End Using
            Using cmd As New SqlClient.SqlCommand($"INSERT INTO [DatabaseSettings] ([Item],{column}) VALUES (@item,@value)", conn)
                cmd.Parameters.AddWithValue("@item", itemName)
                cmd.Parameters.AddWithValue("@value", value)
                Return cmd.ExecuteNonQuery() > 0
            End Using
        End Function

    End Module

    ''' <summary>Reads name/value settings rows loaded into a DataTable (columns chosen by position).</summary>
    Public Class SettingsReader

        Private ReadOnly _values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(table As DataTable, nameColumn As Integer, valueColumn As Integer)
            For Each row As DataRow In table.Rows
                If Not row.IsNull(nameColumn) Then _values(row(nameColumn).ToString) = row(valueColumn)
            Next
        End Sub

        Public Function GetSetting(name As String, defaultValue As String) As String
            Dim value As Object = Nothing
            If Not _values.TryGetValue(name, value) OrElse IsDBNull(value) Then Return defaultValue
            Return value.ToString
        End Function

        ''' <summary>The setting converted to T ("True"/"False" and "1"/"0" for Boolean), else defaultValue.</summary>
        Public Function GetSetting(Of T)(name As String, defaultValue As T) As T
            Dim text = GetSetting(name, CStr(Nothing))
            If text Is Nothing Then Return defaultValue
            Try
                Dim target = GetType(T)
                If target.IsEnum Then Return CType([Enum].Parse(target, text, True), T)
                If target Is GetType(Boolean) Then
                    Dim b As Boolean
                    If Boolean.TryParse(text, b) Then Return CType(CObj(b), T)
                    Return CType(CObj(Val(text) <> 0), T)
                End If
                Return CType(Convert.ChangeType(text, target, Globalization.CultureInfo.InvariantCulture), T)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
                Return defaultValue
            End Try
        End Function

    End Class

    ''' <summary>One news item of a NewsML document.</summary>
    Public Class NewsMLItem
        Public Property Title As String = ""
        Public Property Category As String = ""
        Public Property Keywords As New List(Of String)
        Public Property PriorityText As String = ""
        ''' <summary>The document's own date text (from its first created element), used in unique references.</summary>
        Public Property XmlDate As String = ""
        Public Property AudioFiles As New List(Of NewsMLLink)
        Public Property ImageFiles As New List(Of NewsMLLink)
        ''' <summary>
        ''' True when the item carries the extra story fields a Myriad news export writes
        ''' (guid, priority, web texts...); this reader reads standard NewsML only, so it stays False.
        ''' </summary>
        Public Property HasPSquaredCustomFields As Boolean
        Public Property Guid As String = ""
        Public Property Priority As String = ""
        Public Property HasHighlightWords As String = ""
        Public Property Flags As String = ""
        Public Property Hyperlink As String = ""
        Public Property BodyShort As String = ""
        Public Property WebTitle As String = ""
        Public Property WebSubTitle As String = ""
        Public Property WebBody As String = ""
        Public Property WebBodyShort As String = ""
        Public Property DabBody As String = ""
        Public Property Cut As String = ""
        Public Property OriginalAudioFile As String = ""
        Public Property ExternalReference As String = ""
        Public Property Notes As String = ""
        Public Property StartDateUtc As Date
        Public Property EndDateUtc As Date
        Public Property DeleteDateUtc As Date
        Public Property Author As String = ""
        Public Property Body As String = ""
        Public Property CreateDateUtc As Date?
        ''' <summary>The last words of the body (the out cue of a spoken item).</summary>
        Public Property OutWords As String = ""
    End Class

    ''' <summary>A file a NewsML item links to (audio or image).</summary>
    Public Class NewsMLLink
        Public Property RemoteLocation As String = ""
        Public Property ContentType As String = ""
    End Class

    ''' <summary>
    ''' The items of NewsML documents: NewsML-G2 newsItem elements and NewsML 1.2 NewsItem
    ''' elements, matched by local name whatever their XML namespace.
    ''' </summary>
    Public Class NewsMLItemCollection
        Inherits List(Of NewsMLItem)

        ''' <summary>Adds the items of the document text; text that is not XML adds nothing.</summary>
        Public Sub AddFromString(xml As String, sourceName As String)
            If String.IsNullOrWhiteSpace(xml) Then Return
            Dim doc As XDocument
            Try
                doc = XDocument.Parse(xml)
            Catch ex As Xml.XmlException
                Return
            End Try
            For Each element As XElement In doc.Descendants().Where(Function(e) e.Name.LocalName.Equals("newsItem", StringComparison.OrdinalIgnoreCase))
                Add(ReadItem(element))
            Next
        End Sub

        Private Shared Function First(el As XElement, ParamArray names() As String) As XElement
            Return el.Descendants().FirstOrDefault(Function(e) names.Any(Function(n) e.Name.LocalName.Equals(n, StringComparison.OrdinalIgnoreCase)))
        End Function

        Private Shared Function ReadItem(newsItem As XElement) As NewsMLItem
            Dim result As New NewsMLItem
            result.Title = If(First(newsItem, "headline", "HeadLine")?.Value.Trim, "")
            result.Author = If(First(newsItem, "by", "ByLine")?.Value.Trim, "")
            result.Category = If(First(newsItem, "subject", "SubjectCode")?.Attribute("qcode")?.Value, If(First(newsItem, "subject", "SubjectCode")?.Value.Trim, ""))
            result.Keywords = newsItem.Descendants().Where(Function(e) e.Name.LocalName.Equals("keyword", StringComparison.OrdinalIgnoreCase)).Select(Function(e) e.Value.Trim).ToList
            result.PriorityText = If(First(newsItem, "urgency", "Priority")?.Value.Trim, If(First(newsItem, "Priority")?.Attribute("FormalName")?.Value, ""))
            result.ExternalReference = If(newsItem.Attribute("guid")?.Value, "")
            For Each remote In newsItem.Descendants().Where(Function(e) e.Name.LocalName.Equals("remoteContent", StringComparison.OrdinalIgnoreCase))
                Dim link As New NewsMLLink With {.RemoteLocation = If(remote.Attribute("href")?.Value, ""), .ContentType = If(remote.Attribute("contenttype")?.Value, "")}
                If link.ContentType.StartsWith("audio", StringComparison.OrdinalIgnoreCase) Then result.AudioFiles.Add(link)
                If link.ContentType.StartsWith("image", StringComparison.OrdinalIgnoreCase) Then result.ImageFiles.Add(link)
            Next
            Dim created = First(newsItem, "firstCreated", "FirstCreated", "contentCreated")
            If created IsNot Nothing Then
                result.XmlDate = created.Value.Trim
                Dim d As DateTimeOffset
                If DateTimeOffset.TryParse(created.Value.Trim, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal, d) Then
                    result.CreateDateUtc = d.UtcDateTime
                ElseIf DateTimeOffset.TryParseExact(created.Value.Trim, "yyyyMMdd'T'HHmmsszzz", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then
                    result.CreateDateUtc = d.UtcDateTime
                End If
            End If
            Dim body = First(newsItem, "body", "DataContent")
            If body IsNot Nothing Then
                Dim paragraphs = body.Descendants().Where(Function(e) e.Name.LocalName = "p").Select(Function(p) p.Value.Trim).ToList
                result.Body = If(paragraphs.Any, String.Join(vbCrLf, paragraphs), body.Value.Trim)
            End If
            Dim words = result.Body.Split({" "c, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            result.OutWords = String.Join(" ", words.Skip(Math.Max(0, words.Length - 3)))
            Return result
        End Function

    End Class

End Namespace
