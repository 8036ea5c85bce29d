Imports System.IO
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6.LDRS
Imports GaldeLio.MyriadNewsDatabaseCore6.PaMediaUk
Imports GaldeLio.MyriadNewsDatabaseCore6.Sources
Imports Newtonsoft.Json
Imports Xunit

''' <summary>
''' The rules part 009's capture rests on: a source's configuration file and text fields, the
''' overrides and routing a captured story goes through, and the JSON models of the PA and LDRS
''' APIs with their converters.
''' </summary>
Public Class Part009RulesTests

#Region "Text fields and configuration"
    ''' <summary>
    ''' Two hex digits in braces become that character, so {0D}{0A} gives CR LF and {4A} gives "J".
    ''' A braced pair that is not hex is dropped whole.
    ''' </summary>
    <Fact>
    Public Sub TextFieldCharacterCodesBecomeCharactersAndOtherBracesAreDropped()
        Assert.Equal("A" & vbCr & vbLf & "B", modNewsGeneral.ProcessTextFieldChars("A{0D}{0A}B"))
        Assert.Equal("J", modNewsGeneral.ProcessTextFieldChars("{4A}"))
        Assert.Equal("xy", modNewsGeneral.ProcessTextFieldChars("x{zz}y"))
    End Sub

    ''' <summary>
    ''' With "p" and both flags set, the paragraphs holding only a space, a line feed or a tab are
    ''' removed from each end. The paragraph holding a &lt;br&gt; element counts as content and
    ''' stays, even though it ends up last.
    ''' </summary>
    <Fact>
    Public Sub TrimHtmlElementsDropsLeadingAndTrailingParagraphsOfWhitespaceOnly()
        Dim html = "<p> </p><p>" & vbLf & "</p><p>Rivers rose.</p><p><br></p><p>" & vbTab & "</p>"
        Assert.Equal("<p>Rivers rose.</p><p><br></p>", modNewsGeneral.TrimHtmlElements(Nothing, html, "p", True, True))
    End Sub

    ''' <summary>
    ''' With no suffix, the "SLUG: " field here stops at the line break. With a suffix, the field
    ''' ends before it, and LastEndPosition points just past that suffix, at "Rivers". A missing
    ''' prefix, a missing suffix or an empty TextField all give the default.
    ''' </summary>
    <Fact>
    Public Sub TextFieldTakesTheTextBetweenPrefixAndSuffixOrTheDefault()
        Dim story = "SLUG: floods" & vbCrLf & "BY: Ann Lee" & vbCrLf & "Rivers rose. END"
        Assert.Equal("floods", New TextField With {.Prefix = "SLUG: "}.GetField(story, "none"))
        Dim byLine As New TextField With {.Prefix = "BY: ", .Suffix = vbCrLf}
        Assert.Equal("Ann Lee", byLine.GetField(story, "none"))
        Assert.Equal(story.IndexOf("Rivers"), byLine.LastEndPosition)
        ' Cut from "Ann Lee" on, the first line feed comes after "Ann Lee" and its CR, so the text
        ' between it and " END" is "Rivers rose.".
        Assert.Equal("Rivers rose.", New TextField With {.Prefix = vbLf, .Suffix = " END"}.GetField(story.Substring(story.IndexOf("Ann")), "none"))
        Assert.Equal("none", New TextField With {.Prefix = "DATE: "}.GetField(story, "none"))
        Assert.Equal("none", New TextField With {.Prefix = "BY: ", .Suffix = "@@"}.GetField(story, "none"))
        Assert.Equal("none", New TextField().GetField(story, "none"))
    End Sub

    ''' <summary>
    ''' Each element of the saved file maps to a typed setting. checkIntervalSeconds 90 becomes a
    ''' 90-second TimeSpan, {3A} in the title prefix becomes ":", fields 2 means the Title flag, and
    ''' an Ftp text source sets RequiresFtp and joins basePath and subPath. A Remove1 field lands in
    ''' RemoveSections rather than TextFields. The configured ".mp3" also accepts "MP3" without the
    ''' dot.
    ''' </summary>
    <Fact>
    Public Sub ConfigurationFileRoundTripsThroughSaveAndRead()
        Dim folder = Path.Combine(Path.GetTempPath(), "part009-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Dim configFile = Path.Combine(folder, "pa.cfg")
        File.WriteAllText(configFile,
            "<newsSource><configuration><title>PA wire</title><basePath>ftp://127.0.0.1</basePath><checkIntervalSeconds>90</checkIntervalSeconds>" &
            "<minimumStorySize>40</minimumStorySize><defaultCut>PA</defaultCut><priorityFieldSearchOrder>CheckTitleStart</priorityFieldSearchOrder>" &
            "<modStoryTitle><prefix>PA{3A} </prefix></modStoryTitle>" &
            "<priorityCode><priorityReference>3</priorityReference><text>FLASH</text></priorityCode>" &
            "<categoryCode><category>205</category><text>SPORT</text><matchType>Start</matchType><fields>2</fields></categoryCode></configuration>" &
            "<textSource type=""Ftp""><subPath>/out</subPath><field type=""Body""><prefix>{0A}</prefix></field><field type=""Remove1""><prefix>[</prefix><suffix>]</suffix></field></textSource>" &
            "<audioSource type=""AudioFiles""><subPath>/audio</subPath><extension>.mp3</extension></audioSource></newsSource>")
        Dim config As New NewsSourceConfiguration
        config.Read(configFile)
        Dim copy = Path.Combine(folder, "copy.cfg")
        config.Save(copy)
        Dim reread As New NewsSourceConfiguration
        reread.Read(copy)

        ' Both the original read and the re-read of the saved copy must give the same values,
        ' which shows Save writes everything Read needs.
        For Each c In {config, reread}
            Assert.Equal("PA wire", c.Title)
            Assert.Equal(TimeSpan.FromSeconds(90), c.CheckInterval)
            Assert.Equal("PA: ", c.ModStoryTitle.Prefix)
            Assert.Equal(TextFieldSearchOrderEnum.CheckTitleStart, c.PriorityFieldSearchOrder)
            Assert.Equal("FLASH", c.PriorityCodes.Single.TextToMatch)
            Assert.Equal(CategoryCode.CategoryCodeFieldEnum.Title, c.CategoryCodes.Single.FieldsToCheck)
            Assert.Equal(NewsSourceTextBase.TextSourceTypeEnum.Ftp, c.TextConfigurationType)
            Assert.True(c.RequiresFtp)
            Assert.Equal("ftp://127.0.0.1/out", c.FullTextPath)
            Assert.Equal(vbLf, c.TextConfiguration.TextFields.Single.Field.Prefix)
            Assert.Equal("[", c.TextConfiguration.RemoveSections.Single.Field.Prefix)
            Assert.True(c.AudioConfiguration.IsAllowedAudioExtension("MP3"))
            Assert.False(c.AudioConfiguration.IsAllowedAudioExtension(".wav"))
        Next
    End Sub
#End Region

#Region "Overrides and routing of a captured story"
    ''' <summary>
    ''' A root category 200 with child 205, which has KillHours 24. The settings are set directly on
    ''' the database object, so no SQL is involved.
    ''' </summary>
    Private Shared Function SourceWithCategories() As NewsSource
        Dim source = Part009CaptureTests.NewSource(Path.GetTempPath())
        Dim root As New Category With {.Reference = 200, .Description = "Sport"}
        root.AddCategory(New Category With {.Reference = 205, .Description = "Football", .KillHours = 24})
        source.NewsDatabase.DatabaseSettings = New NewsDatabaseSettings With {.StoryCategories = New List(Of Category) From {root}}
        Return source
    End Function

    ''' <summary>
    ''' The title prefix is not added again when the title already starts with it in any letter
    ''' case, so "pa: Roads" is left alone. DefaultCut fills Cut only when the story has none.
    ''' </summary>
    <Fact>
    Public Sub TextOverridesAddTheTitlePrefixOnceAndTheDefaultCutWhenThereIsNone()
        Dim source = SourceWithCategories()
        source.Configuration.ModStoryTitle = New TextModifier With {.Prefix = "PA: "}
        source.Configuration.DefaultCut = "WIRE"
        Dim fresh As New Story With {.Title = "Floods"}
        Dim prefixed As New Story With {.Title = "pa: Roads", .Cut = "R1"}

        source.DoTextOverrides(fresh)
        source.DoTextOverrides(prefixed)

        Assert.Equal("PA: Floods", fresh.Title)
        Assert.Equal("WIRE", fresh.Cut)
        Assert.Equal("pa: Roads", prefixed.Title)
        Assert.Equal("R1", prefixed.Cut)
    End Sub

    ''' <summary>
    ''' A Start match ignores case: "sport: cup final" begins with SPORT and goes to 205, and 205's
    ''' 24 KillHours push DeleteDateUtc 24 hours past the creation time. "Weather: sport..." has the
    ''' word but not at the start, so it falls to the default category 200, which sets no kill date
    ''' and leaves Date.MinValue.
    ''' </summary>
    <Fact>
    Public Sub CategoryCodesRouteByMatchTypeAndTheCategorySetsTheKillDate()
        Dim source = SourceWithCategories()
        source.Configuration.DefaultStoryCategory = 200
        source.Configuration.CategoryCodes.Add(New CategoryCode With {.CategoryNumber = 205, .TextToMatch = "SPORT", .MatchType = TextMatchTypeEnum.Start, .FieldsToCheck = CategoryCode.CategoryCodeFieldEnum.Title})
        Dim created = New Date(2026, 12, 14, 9, 0, 0, DateTimeKind.Utc)
        Dim sport As New Story With {.Title = "sport: cup final", .CreatedDateUtc = created}
        Dim other As New Story With {.Title = "Weather: sport event rained off", .CreatedDateUtc = created}

        source.DoCategoryRouting(sport, New List(Of String))
        source.DoCategoryRouting(other, New List(Of String))

        Assert.Equal(205, sport.Category)
        Assert.Equal(created.AddHours(24), sport.DeleteDateUtc)
        Assert.Equal(200, other.Category)
        Assert.Equal(Date.MinValue, other.DeleteDateUtc)
    End Sub

    ''' <summary>
    ''' With both Title and Body checked, a Nothing title is passed over without an exception, and
    ''' the Anywhere match still finds "sport" in the body.
    ''' </summary>
    <Fact>
    Public Sub CategoryCodesPassOverAFieldTheStoryLacks()
        Dim source = SourceWithCategories()
        source.Configuration.CategoryCodes.Add(New CategoryCode With {.CategoryNumber = 205, .TextToMatch = "SPORT", .MatchType = TextMatchTypeEnum.Anywhere, .FieldsToCheck = CategoryCode.CategoryCodeFieldEnum.Title Or CategoryCode.CategoryCodeFieldEnum.Body})
        ' As a PA or LDRS item without a headline gives it.
        Dim noTitle As New Story With {.Title = Nothing, .Body = "Cup final: sport at its best", .CreatedDateUtc = New Date(2026, 12, 14, 9, 0, 0, DateTimeKind.Utc)}

        source.DoCategoryRouting(noTitle, New List(Of String))

        Assert.Equal(205, noTitle.Category)
    End Sub
#End Region

#Region "PA and LDRS models"
    ''' <summary>
    ''' PALink's href is percent-decoded, and NinJSRendition decodes HTML entities in its title and
    ''' percent codes in its filename. A number where a string is expected comes back as Nothing,
    ''' not "42".
    ''' </summary>
    <Fact>
    Public Sub UrlDecodedStringConvertersDecodeStringsAndLeaveOtherTokensOut()
        Dim link = JsonConvert.DeserializeObject(Of PALink)("{""rel"":""self"",""href"":""https%3A%2F%2Fapi.example%2Fitem%3Fid%3D1%26v%3D2""}")
        Assert.Equal("https://api.example/item?id=1&v=2", link.Href)
        Dim rendition = JsonConvert.DeserializeObject(Of NinJSRendition)("{""title"":""Caf&eacute;"",""filename"":""my%20clip.mp3""}")
        Assert.Equal("Café", rendition.Title)
        Assert.Equal("my clip.mp3", rendition.Filename)
        Dim numeric = JsonConvert.DeserializeObject(Of NinJSRendition)("{""filename"":42}")
        Assert.Null(numeric.Filename)
    End Sub

    ''' <summary>
    ''' "composite" maps to the Composite type, and entities are decoded in the headline, body and
    ''' subject names. Rendition keys become Titles in document order, and OriginalImage is the
    ''' rendition keyed "original".
    ''' </summary>
    <Fact>
    Public Sub PaPacketReadsStoriesWithDecodedTextAndTheirFeatureImage()
        Dim json =
            "{""total"":1,""limit"":10,""offset"":0,""item"":[{""uri"":""urn:pa:1"",""type"":""composite"",""pubstatus"":""usable"",""urgency"":3," &
            """headline"":""Rock &amp; roll"",""body_text"":""&lt;p&gt;Text&lt;/p&gt;"",""embargoed"":""2026-12-14T09:00:00Z""," &
            """subject"":[{""code"":""S1"",""name"":""Music &amp; arts""}]," &
            """associations"":{""featureimage"":{""headline"":""Stage"",""renditions"":{""thumb"":{""href"":""http://img/t.jpg"",""mimetype"":""image/jpeg"",""width"":100}," &
            """original"":{""href"":""http://img/o.jpg"",""mimetype"":""image/jpeg"",""width"":2000}}}}}]}"
        Dim packet = JsonConvert.DeserializeObject(Of PANewsPacket)(json)

        Dim story = packet.Items.Single
        Assert.Equal(PANewsStory.ContentTypeEnum.Composite, story.Type)
        Assert.Equal("Rock & roll", story.Headline)
        Assert.Equal("<p>Text</p>", story.BodyText)
        Assert.Equal("Music & arts", story.Subject.Single.Name)
        ' EmbargoedUntil may come back in local time, so ToUniversalTime returns it to the instant
        ' written with "Z" in the JSON.
        Assert.Equal(New Date(2026, 12, 14, 9, 0, 0), story.EmbargoedUntil.Value.ToUniversalTime)
        Dim image = story.Associations.GetFirstImage
        Assert.Equal({"thumb", "original"}, image.Renditions.Select(Function(r) r.Title))
        Assert.Equal("http://img/o.jpg", image.OriginalImage.Href)
    End Sub

    ''' <summary>
    ''' The associations object becomes a list in document order, one entry per key, with renditions
    ''' null read as an empty list and no associations at all as an empty list. The audio and image
    ''' renditions are found by mime type. The test expects no OriginalImage, even though one
    ''' rendition is keyed "original", because that rendition is audio.
    ''' </summary>
    <Fact>
    Public Sub LdrsPacketReadsStoriesAndTheirAssociationsFromTheRawJson()
        Dim json =
            "{""total"":1,""item"":[{""id"":""l1"",""headline"":""Council &amp; budget"",""embargotime"":""2026-12-14T10:00:00Z"",""urgency"":5," &
            """associations"":{""featuremedia"":{""id"":""a1"",""headline"":""Clip"",""renditions"":{""original"":{""href"":""http://m/clip.mp3"",""mimetype"":""audio/mpeg"",""filename"":""council%20clip.mp3""}," &
            """still"":{""href"":""http://m/still.jpg"",""mimetype"":""image/jpeg""}}},""other"":{""id"":""a2"",""renditions"":null}}}]}"
        Dim packet = JsonConvert.DeserializeObject(Of LDRSNewsPacket)(json)

        Dim story = packet.Items.Single
        Assert.Equal("Council & budget", story.Headline)
        Assert.Equal(New Date(2026, 12, 14, 10, 0, 0), story.EmbargoedUntil.Value.ToUniversalTime)
        Assert.Equal({"a1", "a2"}, story.Associations.Select(Function(a) a.Id))
        Dim media = story.Associations.First
        Assert.Equal("http://m/clip.mp3", media.GetFirstAudio.Href)
        Assert.Equal("http://m/still.jpg", media.GetFirstImage.Href)
        Assert.Null(media.OriginalImage)
        Assert.Empty(story.Associations(1).Renditions)
        Assert.Empty(JsonConvert.DeserializeObject(Of LDRSNewsStory)("{""id"":""l2""}").Associations)
    End Sub

    ''' <summary>
    ''' A renditions array where an object is expected is skipped, leaving Renditions empty or
    ''' OriginalImage Nothing. In the PA item the headline comes after the associations, so reading
    ''' it shows parsing carries on past the skipped array.
    ''' </summary>
    <Fact>
    Public Sub RenditionsSentAsAnArrayAreSkippedAndTheRestOfTheStoryIsRead()
        Dim pa = JsonConvert.DeserializeObject(Of PANewsPacket)(
            "{""total"":1,""item"":[{""uri"":""urn:pa:2"",""associations"":{""featureimage"":{""renditions"":[],""headline"":""Stage""}},""headline"":""Floods""}]}")
        Dim paStory = pa.Items.Single
        Assert.Equal("Floods", paStory.Headline)
        Assert.Equal("Stage", paStory.Associations.FeatureImage.Headline)
        Assert.Null(paStory.Associations.FeatureImage.OriginalImage)

        Dim ldrs = JsonConvert.DeserializeObject(Of LDRSNewsStory)(
            "{""id"":""l3"",""associations"":{""featuremedia"":{""id"":""a3"",""renditions"":[],""headline"":""Clip""}}}")
        Dim media = ldrs.Associations.Single
        Assert.Equal("Clip", media.Headline)
        Assert.Empty(media.Renditions)
    End Sub
#End Region

End Class
