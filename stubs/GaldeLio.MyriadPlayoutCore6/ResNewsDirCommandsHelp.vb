' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (not served by any registry): the
' command help that part 005's hub lists besides the commands themselves -- the examples (none are
' known here), the command language strings (the command resources' names and texts) and the help
' text as HTML. Worked out for real from what the stand-in holds.
Imports System.Globalization
Imports System.Net

Namespace GaldeLio.MyriadPlayoutCore6.Commands

    Partial Public MustInherit Class ProcessorBase

        ''' <summary>Examples of commands: none are held here.</summary>
        Public Shared Function GetAllCommandExamples() As List(Of CommandExampleStructure)
            Return New List(Of CommandExampleStructure)
        End Function

        ''' <summary>The command resources' strings, by name.</summary>
        Public Shared Function GetAllCommandLanguageStrings() As List(Of CommandLanguageStructure)
            Dim entries = My.Resources.CommandResources.ResourceManager.GetResourceSet(CultureInfo.InvariantCulture, True, True)
            Return entries.Cast(Of DictionaryEntry)().Select(Function(e) New CommandLanguageStructure With {.Key = CStr(e.Key), .Text = CStr(e.Value)}).
                OrderBy(Function(e) e.Key).ToList()
        End Function

        ''' <summary>The help text as HTML, one line a paragraph.</summary>
        Public Shared Function GetAvailableCommandsHtml() As String
            Return String.Concat(GetAvailableCommandsText().Split({vbCrLf, vbLf}, StringSplitOptions.None).Select(Function(l) $"<p>{WebUtility.HtmlEncode(l)}</p>"))
        End Function

    End Class

End Namespace
