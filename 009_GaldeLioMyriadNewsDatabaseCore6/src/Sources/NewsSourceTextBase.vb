Imports System.ComponentModel
Imports System.Threading
Imports System.Xml.Linq
Imports GaldeLio.MyriadNewsDatabaseCore6.Processing

Namespace Sources

    ''' <summary>
    ''' The text half of a capture source: where stories come from (a folder, an FTP server, RSS
    ''' feeds, the PA content API or LDRS) and how their text is cut into fields. Each kind
    ''' overrides GetNewStoriesAsync.
    ''' </summary>
    Public MustInherit Class NewsSourceTextBase
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Description gives the display text. ToXElement writes the member name to the type
        ''' attribute, which Create's caller reads back.
        ''' </summary>
        Public Enum TextSourceTypeEnum
            <Description("None")> None
            <Description("Folder")> Folder
            <Description("FTP")> Ftp
            <Description("RSS feed")> RssFeed
            <Description("PA Media UK")> PAMediaUk
            <Description("LDRS")> LDRS
            <Description("Audio folder")> AudioFolder
            <Description("Audio FTP")> AudioFtp
        End Enum

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>The debug level of the source's log lines.</summary>
        Protected ReadOnly Property DebugMode As DebugMode = GaldeLio.Common6.DebugMode.Debug

        Protected Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        ''' <summary>The text source kind for a configuration's textSource type.</summary>
        Public Shared Function Create(type As TextSourceTypeEnum) As NewsSourceTextBase
            ' RssFeed, PAMediaUk and LDRS get their own classes, and None gives Nothing, so
            ' callers must allow for no text half. Every other kind, including Folder, Ftp,
            ' AudioFolder and AudioFtp, shares TextSourceFiles.
            Dim result As NewsSourceTextBase
            Select Case type
                Case TextSourceTypeEnum.RssFeed
                    result = New TextSourceRss
                Case TextSourceTypeEnum.PAMediaUk
                    result = New TextSourcePAContentApi
                Case TextSourceTypeEnum.LDRS
                    result = New TextSourceLDRS
                Case TextSourceTypeEnum.None
                    Return Nothing
                Case Else
                    result = New TextSourceFiles
            End Select
            ' Set after construction so the shared file class carries which of its kinds it stands
            ' for.
            result.SourceType = type
            Return result
        End Function

        Public Property SourceType As TextSourceTypeEnum
        ''' <summary>The source that is using this configuration (set by InitialiseAsync).</summary>
        Public Property Source As NewsSource
        ''' <summary>Folder or FTP path below the configuration's BasePath.</summary>
        Public Property SubPath As String = ""
        Public Property ApiKey As String = ""
        Public Property DeleteAfterImport As Boolean
        ''' <summary>Folder names (wildcards allowed) to skip; empty scans every folder.</summary>
        Public Property ExcludeFolders As New List(Of String)
        ''' <summary>Prefix and suffix of the story file names to pick up.</summary>
        Public Property ModStoryFileFilename As New TextModifier
        Public Property TextFields As New List(Of TextFieldItem)
        Public Property RemoveSections As New List(Of TextFieldItem)

        ''' <summary>False for a folder name that ExcludeFolders names (Like pattern, ignoring case).</summary>
        Public Function CanScanFolder(folderName As String) As Boolean
            ' Both sides are lower-cased, so the Like match ignores case whatever Option Compare
            ' says. Pattern "arch*" excludes "Archive". An empty list lets every folder through.
            Return Not ExcludeFolders.Any(Function(f) LCase(folderName) Like LCase(f))
        End Function

        ''' <summary>
        ''' The base only records the source. Kinds that need connections or setup override this.
        ''' </summary>
        Public Overridable Async Function InitialiseAsync(source As NewsSource) As Task
            Me.Source = source
            Await Task.CompletedTask
        End Function

        Friend MustOverride Function GetNewStoriesAsync(source As NewsSource, ct As CancellationToken) As Task(Of List(Of NewStoryInfo))

        ''' <summary>Removes a story's file once imported (folder and FTP sources do).</summary>
        Friend Overridable Function DeleteSourceItemAsync(path As String) As Task
            ' The base does nothing, so kinds without files to remove need no override.
            Return Task.CompletedTask
        End Function

        Public Overridable Function CloseAsync() As Task
            Return Task.CompletedTask
        End Function

        ''' <summary>Reads the textSource element's settings and fields.</summary>
        Public Overridable Sub ReadFromXElement(el As XElement)
            If el Is Nothing Then Return
            ' Scalar settings default to their current values. The file-name modifier, excluded
            ' folders and field lists below are replaced outright.
            SubPath = XmlFn.ReadSettingFromXml(el, "subPath", SubPath)
            ApiKey = XmlFn.ReadSettingFromXml(el, "apiKey", ApiKey)
            DeleteAfterImport = XmlFn.ReadSettingFromXml(Of Boolean)(el, "deleteAfterImport", DeleteAfterImport)
            ModStoryFileFilename = TextModifier.FromXElement(el.Element("fileName"))
            ExcludeFolders = el.Elements("excludeFolder").Select(Function(x) x.Value).ToList
            ' A field without a type attribute is treated as Body.
            Dim fields = el.Elements("field").Select(Function(f) New TextFieldItem With {
                .Type = XmlFn.ReadAttribute(Of TextFieldMemberEnum)(f, "type", TextFieldMemberEnum.Body),
                .Field = TextField.FromXElement(f)}).ToList
            ' Remove1 to Remove5 fields go to RemoveSections and all others to TextFields. Each
            ' list keeps document order.
            Dim removeTypes = {TextFieldMemberEnum.Remove1, TextFieldMemberEnum.Remove2, TextFieldMemberEnum.Remove3, TextFieldMemberEnum.Remove4, TextFieldMemberEnum.Remove5}
            TextFields = fields.Where(Function(f) Not removeTypes.Contains(f.Type)).ToList
            RemoveSections = fields.Where(Function(f) removeTypes.Contains(f.Type)).ToList
        End Sub

        Public Overridable Function ToXElement(name As String) As XElement
            Dim el As New XElement(name, New XAttribute("type", SourceType.ToString),
                XmlFn.ToXElement(SubPath, "subPath"),
                XmlFn.ToXElement(ApiKey, "apiKey"),
                XmlFn.ToXElement(DeleteAfterImport, "deleteAfterImport"),
                ModStoryFileFilename.ToXElement("fileName"))
            For Each f In ExcludeFolders
                el.Add(New XElement("excludeFolder", f))
            Next
            ' TextFields are written before RemoveSections, so interleaved fields are regrouped on
            ' save, though each list keeps its own order when read back.
            For Each f In TextFields.Concat(RemoveSections)
                el.Add(New XElement("field", New XAttribute("type", f.Type.ToString),
                    XmlFn.ToXElementCData(f.Field.RawPrefix, "prefix"), XmlFn.ToXElementCData(f.Field.RawSuffix, "suffix")))
            Next
            Return el
        End Function

    End Class

    ''' <summary>The audio half of a capture source: audio files in a folder or on FTP, or links in the stories.</summary>
    Public Class NewsSourceAudioBase

        Public Enum AudioSourceTypeEnum
            <Description("None")> None
            <Description("Audio files")> AudioFiles
            <Description("From story links")> FromStoryLinks
        End Enum

        Public Property SourceType As AudioSourceTypeEnum
        Public Property SubPath As String = ""
        Public Property ExcludeFolders As New List(Of String)
        Public Property ModAudioFilename As New TextModifier
        Public Property ModMediaItemTitle As New TextModifier
        ''' <summary>Extensions (with the dot) of the audio files to import.</summary>
        Public Property ImportAudioFilenameExtensions As New List(Of String)

        Public Function CanScanFolder(folderName As String) As Boolean
            ' Same lower-cased Like match as the text half's CanScanFolder.
            Return Not ExcludeFolders.Any(Function(f) LCase(folderName) Like LCase(f))
        End Function

        Public Function IsAllowedAudioExtension(extension As String) As Boolean
            If String.IsNullOrEmpty(extension) Then Return False
            ' Both the argument and each configured entry gain a leading dot when missing. "mp3"
            ' and ".MP3" both match a configured "mp3", and an empty extension never matches.
            If Not extension.StartsWith(".") Then extension = "." & extension
            Return ImportAudioFilenameExtensions.Any(Function(e) String.Equals(If(e.StartsWith("."), e, "." & e), extension, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Overridable Function CloseAsync() As Task
            Return Task.CompletedTask
        End Function

        ''' <summary>
        ''' Not overridable, and the type attribute is not read here. The caller sets SourceType
        ''' before calling.
        ''' </summary>
        Public Sub ReadFromXElement(el As XElement)
            If el Is Nothing Then Return
            SubPath = XmlFn.ReadSettingFromXml(el, "subPath", SubPath)
            ModAudioFilename = TextModifier.FromXElement(el.Element("fileName"))
            ModMediaItemTitle = TextModifier.FromXElement(el.Element("mediaItemTitle"))
            ExcludeFolders = el.Elements("excludeFolder").Select(Function(x) x.Value).ToList
            ImportAudioFilenameExtensions = el.Elements("extension").Select(Function(x) x.Value).ToList
        End Sub

        Public Function ToXElement(name As String) As XElement
            Dim el As New XElement(name, New XAttribute("type", SourceType.ToString),
                XmlFn.ToXElement(SubPath, "subPath"),
                ModAudioFilename.ToXElement("fileName"),
                ModMediaItemTitle.ToXElement("mediaItemTitle"))
            For Each f In ExcludeFolders
                el.Add(New XElement("excludeFolder", f))
            Next
            ' One extension element per entry, written as configured, with or without its dot.
            For Each e In ImportAudioFilenameExtensions
                el.Add(New XElement("extension", e))
            Next
            Return el
        End Function

    End Class

End Namespace
