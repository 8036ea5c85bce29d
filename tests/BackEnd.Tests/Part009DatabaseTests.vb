Imports System.IO
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Text.RegularExpressions
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadNewsDatabaseCore6.Database
Imports GaldeLio.MyriadNewsDatabaseCore6.LegacyMyriad4
Imports Xunit

''' <summary>
''' Part 009's news database jobs that need no SQL Server: the category icon export that part 005
''' runs at start, the checks part 005's hub reaches through INewsDatabase before any SQL, the
''' media range check that archiving a story makes on its audio, and the table scripts that
''' create a new database against the library's own SQL. (Opening, reading and writing a news
''' database need SQL Server.)
''' </summary>
Public Class Part009DatabaseTests

    <Fact>
    Public Async Function CategoryIconExportCopiesTheElevenIconsIntoANewFolderAndKeepsExistingOnes() As Task
        Dim folder = Path.Combine(Path.GetTempPath(), "part009-icons-" & Guid.NewGuid.ToString("N"), "Icons")
        Await MyriadNewsDatabase4.CopyNewsCategoryIconsTo(folder)

        Dim names = Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(n) n).ToArray
        Assert.Equal({"cd.png", "clipboard.png", "clipboardclock.png", "download.png", "filing.png", "irn.png", "page.png", "rss.png", "sky.png", "twitter.png", "waveform.png"}, names)
        Assert.All(names, Sub(n) Assert.Equal(New Byte() {&H89, &H50, &H4E, &H47}, File.ReadAllBytes(Path.Combine(folder, n)).Take(4).ToArray))

        File.WriteAllText(Path.Combine(folder, "rss.png"), "own icon")
        Await MyriadNewsDatabase4.CopyNewsCategoryIconsTo(folder)
        Assert.Equal("own icon", File.ReadAllText(Path.Combine(folder, "rss.png")))
    End Function

    <Fact>
    Public Async Function StoryImageDeleteThroughINewsDatabaseRefusesAMissingStoryOrFileOnEitherDatabase() As Task
        Dim locations As New SharedSettings.FileLocationsClass With {.News = Path.GetTempPath()}
        For Each db In New INewsDatabase() {New NewsDatabase(Nothing, locations), New MyriadNewsDatabase4(locations)}
            Dim noStory = Await db.DeleteStoryImageAttachmentAsync(0, "photo.jpg")
            Dim noFile = Await db.DeleteStoryImageAttachmentAsync(42, " ")

            Assert.False(noStory.Result)
            Assert.Equal("storyReference", Assert.IsType(Of ArgumentException)(noStory.Exception).Message)
            Assert.False(noFile.Result)
            Assert.Equal("filename", Assert.IsType(Of ArgumentException)(noFile.Exception).Message)
        Next
    End Function

    <Fact>
    Public Sub ANewRootStoryCategoryTakesAReferenceAboveTheHighestRoot()
        Dim db As New NewsDatabase(Nothing, New SharedSettings.FileLocationsClass With {.News = Path.GetTempPath()})
        ' The two default roots (new stories, archive) and one root a user added after them.
        Dim roots = {100, 900, 1000}.Select(Function(r) New Category With {.Reference = r}).ToList

        Assert.Equal(1100, db.GetNewCategoryReference(CategoryTypeEnum.Story, New Category, roots))
    End Sub

    <Fact>
    Public Sub ArchivingMayMoveOnlyAudioInsideAMediaRangeOfTheCurrentUser()
        Dim myriad As New MyriadDatabase(New SharedSettings.FileLocationsClass, "Part009Ranges", Nothing, True)
        MyriadMedia.WriteMediaRanges(myriad.GetNewDbConnectionAsync(False).Result, New List(Of MediaRange) From {New MediaRange With {.StartId = 1000, .EndId = 1099, .UserReference = 7}})
        Dim db As New NewsDatabase(Nothing, New SharedSettings.FileLocationsClass With {.News = Path.GetTempPath()}) With {.MyriadDatabase = myriad, .CurrentUser = New MyriadUser With {.Reference = 7}}

        Assert.True(db.CanAutoAlterAudio(1050).Result)
        Assert.False(db.CanAutoAlterAudio(5000).Result)
    End Sub

    ''' <summary>
    ''' The string literals of each method of the v6 news library, in order (async bodies and
    ''' lambdas included). The legacy v4 class works on the old schema, which no script creates;
    ''' a method whose locals need WPF's PresentationCore cannot be read under Mono.
    ''' </summary>
    Private Shared Function StringsByMethod(asm As Assembly) As List(Of List(Of String))
        Dim oneByte(255), twoByte(255) As OpCode
        For Each f In GetType(OpCodes).GetFields(BindingFlags.Public Or BindingFlags.Static)
            Dim op = CType(f.GetValue(Nothing), OpCode)
            If op.Size = 1 Then oneByte(op.Value And &HFF) = op Else twoByte(op.Value And &HFF) = op
        Next
        Dim types As Type()
        Try
            types = asm.GetTypes
        Catch ex As ReflectionTypeLoadException
            types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray
        End Try
        Dim result As New List(Of List(Of String))
        Const all = BindingFlags.DeclaredOnly Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static
        For Each m In types.Where(Function(t) Not t.FullName.Contains(".LegacyMyriad4.")).SelectMany(Function(t) t.GetMethods(all).Cast(Of MethodBase).Concat(t.GetConstructors(all)))
            Dim il As Byte()
            Try
                il = m.GetMethodBody?.GetILAsByteArray
            Catch ex As FileNotFoundException
                Continue For
            End Try
            If il Is Nothing Then Continue For
            Dim strings As New List(Of String)
            Dim i = 0
            Do While i < il.Length
                Dim op = If(il(i) = &HFE, twoByte(il(i + 1)), oneByte(il(i)))
                i += op.Size
                Select Case op.OperandType
                    Case OperandType.InlineNone
                    Case OperandType.ShortInlineBrTarget, OperandType.ShortInlineI, OperandType.ShortInlineVar : i += 1
                    Case OperandType.InlineVar : i += 2
                    Case OperandType.InlineI8, OperandType.InlineR : i += 8
                    Case OperandType.InlineSwitch : i += 4 + 4 * BitConverter.ToInt32(il, i)
                    Case Else
                        If op = OpCodes.Ldstr Then strings.Add(m.Module.ResolveString(BitConverter.ToInt32(il, i)))
                        i += 4
                End Select
            Loop
            result.Add(strings)
        Next
        Return result
    End Function

    <Fact>
    Public Sub EveryColumnTheLibrarysSqlNamesInATableStandsInThatTablesScript()
        Dim asm = GetType(NewsDatabase).Assembly
        Dim scriptColumns = asm.GetManifestResourceNames.Where(Function(n) n.EndsWith(".Table.sql")).ToDictionary(
            Function(n) n.Split("."c)(3),
            Function(n) Regex.Matches(New StreamReader(asm.GetManifestResourceStream(n)).ReadToEnd, "^\s*\[(\w+)\]", RegexOptions.Multiline).Cast(Of Match).Select(Function(c) c.Groups(1).Value).ToList)
        Dim tableName = Function(t As String) $"(?<![\w.\\-])\[?{t}\]?(?![\w$])"
        Dim named = scriptColumns.Keys.ToDictionary(Function(t) t, Function(t) New HashSet(Of String))
        ' A statement is built from a method's literals in order: a literal that names one table,
        ' and the literals after it that name none, name that table's columns in brackets, where
        ' they are set or compared to a parameter, and in an INSERT list. In a query, a name
        ' qualified with a table belongs to that table wherever it stands.
        For Each methodStrings In StringsByMethod(asm)
            Dim table As String = Nothing
            For Each literal In methodStrings
                Dim tables = scriptColumns.Keys.Where(Function(t) Regex.IsMatch(literal, tableName(t))).ToList
                If Regex.IsMatch(literal, "\b(SELECT|FROM|JOIN|WHERE)\b") Then
                    For Each t In tables
                        named(t).UnionWith(Regex.Matches(literal, tableName(t) & "\.\[?(\w+)").Cast(Of Match).Select(Function(c) c.Groups(1).Value))
                    Next
                End If
                If tables.Count > 0 Then table = If(tables.Count = 1, tables(0), Nothing)
                If table Is Nothing Then Continue For
                Dim columns = Regex.Matches(literal, "\[(\w+)\]|(?<![\w.])(\w+)\s*(?:[=<>]+|\bLIKE\b)\s*@").Cast(Of Match).Select(Function(c) c.Groups(1).Value & c.Groups(2).Value).ToList
                For Each list As Match In Regex.Matches(literal, "INSERT INTO " & tableName(table) & "\s*\(([^)]*)\)")
                    columns.AddRange(list.Groups(1).Value.Split(","c).Select(Function(c) c.Trim.Trim("["c, "]"c)))
                Next
                named(table).UnionWith(columns.Where(Function(c) c <> "dbo" AndAlso Not scriptColumns.ContainsKey(c)))
            Next
        Next

        Assert.Contains("CreateDateUtc", named("Stories")) ' the story write, search and housekeeping
        Assert.Empty(named.SelectMany(Function(n) n.Value.Except(scriptColumns(n.Key), StringComparer.OrdinalIgnoreCase).Select(Function(c) $"{n.Key}.{c}")))
    End Sub

End Class
