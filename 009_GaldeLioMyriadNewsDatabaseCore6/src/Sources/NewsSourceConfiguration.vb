Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Xml.Linq
Imports GaldeLio.MyriadNewsDatabaseCore6.Processing

Namespace Sources

    ''' <summary>
    ''' A capture source's settings, read from its configuration file under News\Sources. The file
    ''' is XML: a newsSource root holding a configuration element (the element names below), with
    ''' a textSource and an audioSource element for the two halves of the capture. The processed
    ''' story and audio lists (.dsl/.dal beside the file) hold one unique reference a line.
    ''' </summary>
    Public Class NewsSourceConfiguration
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' None of the auto-properties in this class raise this event themselves. Only calls to
        ''' NotifyPropertyChanged do.
        ''' </summary>
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        ''' <summary>
        ''' Both sets compare with ordinal, case-ignoring rules, so "AB12" and "ab12" count as the
        ''' same reference. A reference is stored once however often it is added or appears in the
        ''' file.
        ''' </summary>
        Private ReadOnly _ProcessedStories As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _ProcessedAudio As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Stays Nothing until the matching Load call. While it is unset, AddToList records
        ''' references in memory only and writes no file.
        ''' </summary>
        Private _ProcessedStoryListFile As String
        Private _ProcessedAudioListFile As String
        ''' <summary>
        ''' One lock guards both sets and the file appends. A lookup therefore never sees a set
        ''' half-cleared by LoadList, and two appends to one list file never interleave.
        ''' </summary>
        Private ReadOnly _ListLock As New Object

        ''' <summary>The source this configuration belongs to.</summary>
        Public Property NewsSource As NewsSource

        Public Property Title As String = ""
        Public Property BasePath As String = ""
        ''' <summary>
        ''' Saved and read as whole seconds (checkIntervalSeconds). CInt rounds any fraction, so
        ''' 90.6 seconds is written as 91.
        ''' </summary>
        Public Property CheckInterval As TimeSpan = TimeSpan.FromMinutes(1)
        Public Property RequireCredentials As Boolean
        Public Property UserName As String = ""
        Public Property Password As String = ""
        Public Property TextFormat As TextSourceFormatEnum = TextSourceFormatEnum.Plain
        Public Property MinimumStorySize As Integer
        Public Property DefaultStoryCategory As Integer
        Public Property DefaultStoryPriority As Integer
        Public Property DefaultAudioCategory As Integer
        Public Property DefaultCut As String = ""
        Public Property AutoAssignAudio As Boolean
        Public Property ClearMediaCount As Integer
        Public Property CreateRemotePreview As Boolean
        Public Property ForceNormalFont As Boolean
        Public Property LastCapturedMediaId As Integer
        Public Property PriorityFieldSearchOrder As TextFieldSearchOrderEnum = TextFieldSearchOrderEnum.UseDefault
        Public Property ModStoryTitle As New TextModifier
        Public Property ModAuthor As New TextModifier
        Public Property PriorityCodes As New List(Of NewsPriorityCode)
        Public Property CategoryCodes As New List(Of CategoryCode)

        ''' <summary>
        ''' Either half may be Nothing when the file has no textSource or audioSource element. The
        ''' two Type properties below then report None.
        ''' </summary>
        Public Property TextConfiguration As NewsSourceTextBase
        Public Property AudioConfiguration As NewsSourceAudioBase

        Public ReadOnly Property TextConfigurationType As NewsSourceTextBase.TextSourceTypeEnum
            Get
                Return If(TextConfiguration Is Nothing, NewsSourceTextBase.TextSourceTypeEnum.None, TextConfiguration.SourceType)
            End Get
        End Property

        Public ReadOnly Property AudioConfigurationType As NewsSourceAudioBase.AudioSourceTypeEnum
            Get
                Return If(AudioConfiguration Is Nothing, NewsSourceAudioBase.AudioSourceTypeEnum.None, AudioConfiguration.SourceType)
            End Get
        End Property

        ''' <summary>
        ''' Builds a new NetworkCredential on every read from the current UserName and Password.
        ''' RequireCredentials is not consulted here.
        ''' </summary>
        Public ReadOnly Property Credentials As NetworkCredential
            Get
                Return New NetworkCredential(UserName, Password)
            End Get
        End Property

        ''' <summary>True when text or audio is fetched from an FTP server.</summary>
        Public ReadOnly Property RequiresFtp As Boolean
            Get
                Return TextConfigurationType = NewsSourceTextBase.TextSourceTypeEnum.Ftp OrElse TextConfigurationType = NewsSourceTextBase.TextSourceTypeEnum.AudioFtp
            End Get
        End Property

        ''' <summary>BasePath joined with the text source's sub path.</summary>
        Public ReadOnly Property FullTextPath As String
            Get
                ' With no text configuration the sub path is Nothing, and CombinePath returns
                ' BasePath unchanged.
                Return CombinePath(BasePath, TextConfiguration?.SubPath)
            End Get
        End Property

        ''' <summary>BasePath joined with the audio source's sub path.</summary>
        Public ReadOnly Property FullAudioPath As String
            Get
                Return CombinePath(BasePath, AudioConfiguration?.SubPath)
            End Get
        End Property

        ''' <summary>
        ''' Joins with "/" when the base holds "://" or the sub path starts with "/". Path.Combine
        ''' would otherwise treat a leading "/" as rooted and drop the base. For example, base "in/"
        ''' and sub "/wire" give "in/wire", and base "D:\News" with sub "Wire" gives "D:\News\Wire"
        ''' by Path.Combine.
        ''' </summary>
        Private Shared Function CombinePath(basePath As String, subPath As String) As String
            If String.IsNullOrEmpty(subPath) Then Return basePath
            ' An empty sub path has already returned the base, so here only the sub path is used.
            If String.IsNullOrEmpty(basePath) Then Return subPath
            If basePath.Contains("://") OrElse subPath.StartsWith("/") Then Return basePath.TrimEnd("/"c) & "/" & subPath.TrimStart("/"c)
            Return Path.Combine(basePath, subPath)
        End Function

#Region "Read and save"
        ''' <summary>Reads the configuration file. A missing element keeps its default.</summary>
        Public Sub Read(file As String)
            ' XDocument.Load throws for a missing file or malformed XML, and those exceptions
            ' reach the caller. A well-formed file with another root is reported as
            ' InvalidDataException instead.
            Dim root = XDocument.Load(file).Element("newsSource")
            If root Is Nothing Then Throw New InvalidDataException($"{file}: no newsSource element")
            ReadFromXElement(root)
        End Sub

        Public Sub ReadFromXElement(root As XElement)
            ' When the configuration element is absent, no setting, modifier or code list changes,
            ' but the textSource and audioSource elements are still read below.
            Dim el = root.Element("configuration")
            If el IsNot Nothing Then
                Title = XmlFn.ReadSettingFromXml(el, "title", Title)
                BasePath = XmlFn.ReadSettingFromXml(el, "basePath", BasePath)
                ' The current interval is passed as the default, so a fresh object without
                ' checkIntervalSeconds keeps 60 seconds. A value of 300 gives five minutes.
                CheckInterval = TimeSpan.FromSeconds(XmlFn.ReadSettingFromXml(Of Integer)(el, "checkIntervalSeconds", CInt(CheckInterval.TotalSeconds)))
                RequireCredentials = XmlFn.ReadSettingFromXml(Of Boolean)(el, "requireCredentials", RequireCredentials)
                UserName = XmlFn.ReadSettingFromXml(el, "userName", UserName)
                Password = XmlFn.ReadSettingFromXml(el, "password", Password)
                TextFormat = XmlFn.ReadSettingFromXml(Of TextSourceFormatEnum)(el, "textFormat", TextFormat)
                MinimumStorySize = XmlFn.ReadSettingFromXml(Of Integer)(el, "minimumStorySize", MinimumStorySize)
                DefaultStoryCategory = XmlFn.ReadSettingFromXml(Of Integer)(el, "defaultStoryCategory", DefaultStoryCategory)
                DefaultStoryPriority = XmlFn.ReadSettingFromXml(Of Integer)(el, "defaultStoryPriority", DefaultStoryPriority)
                DefaultAudioCategory = XmlFn.ReadSettingFromXml(Of Integer)(el, "defaultAudioCategory", DefaultAudioCategory)
                DefaultCut = XmlFn.ReadSettingFromXml(el, "defaultCut", DefaultCut)
                AutoAssignAudio = XmlFn.ReadSettingFromXml(Of Boolean)(el, "autoAssignAudio", AutoAssignAudio)
                ClearMediaCount = XmlFn.ReadSettingFromXml(Of Integer)(el, "clearMediaCount", ClearMediaCount)
                CreateRemotePreview = XmlFn.ReadSettingFromXml(Of Boolean)(el, "createRemotePreview", CreateRemotePreview)
                ForceNormalFont = XmlFn.ReadSettingFromXml(Of Boolean)(el, "forceNormalFont", ForceNormalFont)
                LastCapturedMediaId = XmlFn.ReadSettingFromXml(Of Integer)(el, "lastCapturedMediaId", LastCapturedMediaId)
                PriorityFieldSearchOrder = XmlFn.ReadSettingFromXml(Of TextFieldSearchOrderEnum)(el, "priorityFieldSearchOrder", PriorityFieldSearchOrder)
                ' Unlike the scalar settings, modifiers and code lists are replaced outright. A
                ' missing modStoryTitle gives an empty TextModifier, and no priorityCode elements
                ' gives an empty list, discarding what was there before.
                ModStoryTitle = TextModifier.FromXElement(el.Element("modStoryTitle"))
                ModAuthor = TextModifier.FromXElement(el.Element("modAuthor"))
                PriorityCodes = el.Elements("priorityCode").Select(Function(p) ReadNewsPriorityCodeFromXElement(p)).ToList
                CategoryCodes = el.Elements("categoryCode").Select(Function(c) CategoryCode.FromXElement(c)).ToList
            End If

            Dim textEl = root.Element("textSource")
            ' The type attribute chooses the subclass through Create. A missing attribute reads as
            ' None, for which Create returns Nothing, so the element's settings are then not read
            ' at all.
            TextConfiguration = If(textEl Is Nothing, Nothing, NewsSourceTextBase.Create(XmlFn.ReadAttribute(Of NewsSourceTextBase.TextSourceTypeEnum)(textEl, "type", NewsSourceTextBase.TextSourceTypeEnum.None)))
            ' Skipped when no text configuration was created. Otherwise the new object reads its
            ' own settings from the same element.
            TextConfiguration?.ReadFromXElement(textEl)

            Dim audioEl = root.Element("audioSource")
            ' The audio half is built from this one class for every type. Even a None type still
            ' produces an object and has its settings read, unlike the text half.
            AudioConfiguration = If(audioEl Is Nothing, Nothing, New NewsSourceAudioBase With {.SourceType = XmlFn.ReadAttribute(Of NewsSourceAudioBase.AudioSourceTypeEnum)(audioEl, "type", NewsSourceAudioBase.AudioSourceTypeEnum.None)})
            AudioConfiguration?.ReadFromXElement(audioEl)
        End Sub

        ''' <summary>Writes the configuration to file (a plain name is kept under News\Sources).</summary>
        Public Sub Save(file As String)
            ' A relative name is placed under News\Sources only when the whole chain from source
            ' to file locations exists. Otherwise it stays relative, which .NET resolves against
            ' the current working directory.
            If Not Path.IsPathRooted(file) AndAlso NewsSource?.NewsDatabase?.SharedSettings?.FileLocations IsNot Nothing Then
                file = Path.Combine(NewsSource.NewsDatabase.SharedSettings.FileLocations.News, "Sources", file)
            End If
            ' ReadFromXElement looks each setting up by element name, so order here does not
            ' matter. Each name must match the one read there, or the value falls back to its
            ' default on the next load. Enums are written as member names.
            Dim el As New XElement("configuration",
                XmlFn.ToXElement(Title, "title"),
                XmlFn.ToXElement(BasePath, "basePath"),
                XmlFn.ToXElement(CInt(CheckInterval.TotalSeconds), "checkIntervalSeconds"),
                XmlFn.ToXElement(RequireCredentials, "requireCredentials"),
                XmlFn.ToXElement(UserName, "userName"),
                XmlFn.ToXElement(Password, "password"),
                XmlFn.ToXElement(TextFormat.ToString, "textFormat"),
                XmlFn.ToXElement(MinimumStorySize, "minimumStorySize"),
                XmlFn.ToXElement(DefaultStoryCategory, "defaultStoryCategory"),
                XmlFn.ToXElement(DefaultStoryPriority, "defaultStoryPriority"),
                XmlFn.ToXElement(DefaultAudioCategory, "defaultAudioCategory"),
                XmlFn.ToXElement(DefaultCut, "defaultCut"),
                XmlFn.ToXElement(AutoAssignAudio, "autoAssignAudio"),
                XmlFn.ToXElement(ClearMediaCount, "clearMediaCount"),
                XmlFn.ToXElement(CreateRemotePreview, "createRemotePreview"),
                XmlFn.ToXElement(ForceNormalFont, "forceNormalFont"),
                XmlFn.ToXElement(LastCapturedMediaId, "lastCapturedMediaId"),
                XmlFn.ToXElement(PriorityFieldSearchOrder.ToString, "priorityFieldSearchOrder"),
                ModStoryTitle.ToXElement("modStoryTitle"),
                ModAuthor.ToXElement("modAuthor"))
            ' Each code becomes its own repeated sibling element, which ReadFromXElement collects
            ' with Elements in the same order.
            For Each p In PriorityCodes
                el.Add(modNewsGeneral.ToXElement(p, "priorityCode"))
            Next
            For Each c In CategoryCodes
                el.Add(c.ToXElement("categoryCode"))
            Next
            ' The text and audio halves sit beside the configuration element under newsSource. A
            ' half that is Nothing is left out, so reading the file back gives Nothing again.
            Dim root As New XElement("newsSource", el)
            If TextConfiguration IsNot Nothing Then root.Add(TextConfiguration.ToXElement("textSource"))
            If AudioConfiguration IsNot Nothing Then root.Add(AudioConfiguration.ToXElement("audioSource"))
            ' XDocument.Save replaces any existing file at that path.
            Call New XDocument(root).Save(file)
        End Sub
#End Region

#Region "Processed lists"
        ''' <summary>
        ''' Replaces the in-memory set and remembers the file, so later additions are appended to
        ''' it. Load the list before checking, or references from earlier runs are not recognised.
        ''' </summary>
        Public Sub LoadProcessedStoryList(file As String)
            LoadList(file, _ProcessedStories)
            _ProcessedStoryListFile = file
        End Sub

        Public Sub LoadProcessedAudioList(file As String)
            LoadList(file, _ProcessedAudio)
            _ProcessedAudioListFile = file
        End Sub

        ''' <summary>
        ''' The lookup ignores case. An empty reference is never stored by LoadList or AddToList, so
        ''' it returns False.
        ''' </summary>
        Public Function AlreadyProcessedStory(uniqueReference As String) As Boolean
            SyncLock _ListLock
                Return _ProcessedStories.Contains(uniqueReference)
            End SyncLock
        End Function

        Public Function AlreadyProcessedAudio(uniqueReference As String) As Boolean
            SyncLock _ListLock
                Return _ProcessedAudio.Contains(uniqueReference)
            End SyncLock
        End Function

        ''' <summary>Remembers the reference and appends it to the .dsl file, if one was loaded.</summary>
        Public Sub AddStoryToProcessedList(uniqueReference As String)
            AddToList(uniqueReference, _ProcessedStories, _ProcessedStoryListFile)
        End Sub

        Public Sub AddAudioToProcessedList(uniqueReference As String)
            AddToList(uniqueReference, _ProcessedAudio, _ProcessedAudioListFile)
        End Sub

        ''' <summary>
        ''' Clears first, so a missing file leaves an empty set rather than the previous contents.
        ''' Lines are trimmed and blank ones skipped, so "A1" and "a1 " collapse into one entry.
        ''' </summary>
        Private Sub LoadList(file As String, target As HashSet(Of String))
            SyncLock _ListLock
                target.Clear()
                If IO.File.Exists(file) Then
                    For Each line In IO.File.ReadAllLines(file)
                        If Not String.IsNullOrWhiteSpace(line) Then target.Add(line.Trim)
                    Next
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' The file is appended only when Add reports a new reference, so repeats never add lines
        ''' from here. The write happens inside the lock. If the append throws, the reference stays
        ''' in memory without being written.
        ''' </summary>
        Private Sub AddToList(uniqueReference As String, target As HashSet(Of String), file As String)
            If String.IsNullOrEmpty(uniqueReference) Then Return
            SyncLock _ListLock
                If target.Add(uniqueReference) AndAlso Not String.IsNullOrEmpty(file) Then
                    IO.File.AppendAllLines(file, {uniqueReference})
                End If
            End SyncLock
        End Sub
#End Region

    End Class

    ''' <summary>Prefix and suffix added to, or looked for in, a text (title, author, file name).</summary>
    Public Class TextModifier

        ''' <summary>Prefix and suffix with {XX} character codes turned into characters.</summary>
        Public Property Prefix As String = ""
        Public Property Suffix As String = ""
        ''' <summary>Prefix and suffix as written in the configuration (saved back as they were read).</summary>
        Public Property RawPrefix As String = ""
        Public Property RawSuffix As String = ""

        ''' <summary>
        ''' A missing element yields an empty modifier. Both raw and converted forms are kept:
        ''' matching uses the converted text, while ToXElement writes back exactly what was read.
        ''' </summary>
        Public Shared Function FromXElement(el As XElement) As TextModifier
            Dim m As New TextModifier
            If el Is Nothing Then Return m
            m.RawPrefix = XmlFn.ReadSettingFromXml(el, "prefix", "")
            m.Prefix = ProcessTextFieldChars(m.RawPrefix)
            m.RawSuffix = XmlFn.ReadSettingFromXml(el, "suffix", "")
            m.Suffix = ProcessTextFieldChars(m.RawSuffix)
            Return m
        End Function

        Public Function ToXElement(name As String) As XElement
            ' Writes the raw forms, so {XX} codes are saved as codes and not as the characters
            ' they were turned into.
            Return New XElement(name, XmlFn.ToXElementCData(RawPrefix, "prefix"), XmlFn.ToXElementCData(RawSuffix, "suffix"))
        End Function

    End Class

    ''' <summary>
    ''' A field of a wire-text story: the text between Prefix and Suffix (either may be empty: an
    ''' empty prefix starts at the beginning, an empty suffix runs to the end of the line).
    ''' Prefix and suffix may hold {XX} hex character codes (for example {0D}{0A}).
    ''' </summary>
    Public Class TextField

        Public Property Prefix As String = ""
        Public Property Suffix As String = ""
        ''' <summary>Prefix and suffix as written in the configuration (saved back as they were read).</summary>
        Public Property RawPrefix As String = ""
        Public Property RawSuffix As String = ""
        ''' <summary>Where in the source text the last field GetField found ended (-1 when none).</summary>
        Public Property LastEndPosition As Integer = -1

        Public ReadOnly Property HasSettings As Boolean
            Get
                ' VB string comparison: "> """ is True for any non-empty string and False for ""
                ' or Nothing.
                Return Prefix > "" OrElse Suffix > ""
            End Get
        End Property

        ''' <summary>The field's text in source, or defaultValue when it is not there.</summary>
        Public Function GetField(source As String, defaultValue As String) As String
            ' Reset first so every early return leaves -1 for callers that read the position
            ' afterwards.
            LastEndPosition = -1
            If String.IsNullOrEmpty(source) OrElse Not HasSettings Then Return defaultValue
            Dim start As Integer = 0
            If Prefix > "" Then
                ' Only the first case-insensitive occurrence of the prefix is used.
                Dim p = source.IndexOf(Prefix, StringComparison.OrdinalIgnoreCase)
                If p < 0 Then Return defaultValue
                start = p + Prefix.Length
            End If
            Dim finish As Integer
            If Suffix > "" Then
                ' The suffix search starts after the prefix, so a suffix text appearing earlier in
                ' the source is not taken as the end.
                finish = source.IndexOf(Suffix, start, StringComparison.OrdinalIgnoreCase)
                If finish < 0 Then Return defaultValue
            Else
                ' With no suffix, the field ends at the first CR or LF after its start, or at the
                ' end of the text.
                finish = source.IndexOfAny({ChrW(13), ChrW(10)}, start)
                If finish < 0 Then finish = source.Length
            End If
            ' For example, source "TITLE: Flood warning" then CR LF, with prefix "TITLE: " (7
            ' characters) and no suffix: start 7, finish 20, result "Flood warning", end 20. With
            ' suffix CR LF (2 characters) the end is 22.
            LastEndPosition = finish + If(Suffix > "", Suffix.Length, 0)
            Return source.Substring(start, finish - start)
        End Function

        Public Shared Function FromXElement(el As XElement) As TextField
            ' A missing element gives a field with no settings, so GetField always returns the
            ' default value.
            If el Is Nothing Then Return New TextField
            Dim f As New TextField With {.RawPrefix = XmlFn.ReadSettingFromXml(el, "prefix", ""), .RawSuffix = XmlFn.ReadSettingFromXml(el, "suffix", "")}
            f.Prefix = ProcessTextFieldChars(f.RawPrefix)
            f.Suffix = ProcessTextFieldChars(f.RawSuffix)
            Return f
        End Function

    End Class

    ''' <summary>Which story member a text field fills.</summary>
    Public Class TextFieldItem
        Public Property Type As TextFieldMemberEnum
        Public Property Field As New TextField
    End Class

    ''' <summary>Text that routes a story to a category when found in the chosen fields.</summary>
    Public Class CategoryCode

        ''' <summary>
        ''' Values are powers of two so fields combine. For example, Title Or Body is 6, stored in
        ''' the fields element as that integer.
        ''' </summary>
        <Flags>
        Public Enum CategoryCodeFieldEnum
            None = 0
            Cut = 1
            Title = 2
            Body = 4
            Category = 8
        End Enum

        Public Property CategoryNumber As Integer
        Public Property TextToMatch As String = ""
        Public Property MatchType As TextMatchTypeEnum = TextMatchTypeEnum.WholeField
        Public Property FieldsToCheck As CategoryCodeFieldEnum = CategoryCodeFieldEnum.None

        Public Shared Function FromXElement(el As XElement) As CategoryCode
            ' Missing elements give category 0, empty text, WholeField matching and no fields to
            ' check.
            Return New CategoryCode With {
                .CategoryNumber = XmlFn.ReadSettingFromXml(Of Integer)(el, "category", 0),
                .TextToMatch = XmlFn.ReadSettingFromXml(el, "text", ""),
                .MatchType = XmlFn.ReadSettingFromXml(Of TextMatchTypeEnum)(el, "matchType", TextMatchTypeEnum.WholeField),
                .FieldsToCheck = CType(XmlFn.ReadSettingFromXml(Of Integer)(el, "fields", 0), CategoryCodeFieldEnum)}
        End Function

        Public Function ToXElement(name As String) As XElement
            Return New XElement(name,
                XmlFn.ToXElement(CategoryNumber, "category"),
                XmlFn.ToXElementCData(TextToMatch, "text"),
                XmlFn.ToXElement(MatchType.ToString, "matchType"),
                XmlFn.ToXElement(CInt(FieldsToCheck), "fields"))
        End Function

    End Class

    ''' <summary>A configuration file in News\Sources that a new source can be made from.</summary>
    Public Class SourceTemplateInfo
        Public Property Title As String = ""
        Public Property Filename As String = ""
        Public Property Location As NewsTemplateLocationTypeEnum
        Public Property Name As String
        Public Property TextSource As String
        Public Property AudioSource As String

        Public Sub New()
        End Sub

        Public Sub New(name As String, filename As String, location As NewsTemplateLocationTypeEnum)
            Me.Name = name
            Me.Filename = filename
            Me.Location = location
        End Sub

        ''' <summary>
        ''' Lists that show the object display its Title. The name-taking constructor leaves Title
        ''' empty until it is set.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Title
        End Function
    End Class

End Namespace
