' Expands OCP template strings into text for a station's log items. OcpProcessStringEx splits a
' template into text, tag, condition and CDATA tokens. It then drops conditional blocks whose test
' fails, using TestCondition, and resolves each remaining tag through OcpProcessSubString. One
' cache per call is shared by both steps, so a repeated tag is evaluated once. OcpProcessSubString
' picks a log item relative to the station's now-playing point and maps the field name to a value,
' falling back to late-bound member calls through ProcessTags and InlineCallByName. GetTagsList
' builds the grouped tag catalogue, partly by reflection, and WriteTagsFile saves it as text and
' JSON.
Imports System.Linq.Expressions
Imports System.Reflection
Imports System.ComponentModel
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Ocp
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadOCP6d.My.Resources
Imports GaldeLio.MyriadMediaEngineCore6.MediaEngineCoreMethods
Imports GaldeLio.MyriadMediaEngineCore6.CommonMediaEngineMethods
Imports GaldeLio.MyriadOCP6d.OCP.OcpTagGroup
Imports Newtonsoft.Json
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadOCP6d.OCP
Imports GaldeLio.Common6.ListComparer
Imports System.Text
Imports System.Web

Namespace Formats

''' <summary>
''' New class that will eventually replace the original tokeniser in modOCPCode.vb
''' </summary>
''' <remarks></remarks>
Public Class OcpTagDecoder

#Region " Constants "

    ''' <summary>
    ''' Upper-case member names whose values ProcessTags passes through RemoveTextInChevrons when
    ''' the station's RemoveArtistTitleChevrons setting is on. The lookup compares against the tag
    ''' name converted to upper case, so entries added here must be upper case to match.
    ''' </summary>
    Private Shared ReadOnly ArtistTitleTags() As String = {"ITEMTITLE", "DISPLAYAS", "ARTISTNAME", "DISPLAYBY", "ARTISTNAMES", "ARTISTS", "PRODUCTTITLE", "MUSICTITLE", "PERFORMER", "ITEMSUBTITLE", "NOWPLAYINGDESCRIPTION", "SUMMARY", "SIMPLESUMMARY"}

#End Region

#Region " OCP Token Class "

    ''' <summary>
    ''' Kinds of token produced by the tokeniser in OcpProcessStringEx. ConditionTest is never
    ''' created directly: a Text token is retyped to it when the ')' closing a '[(' test is reached.
    ''' Only CDataStart, CDataEnd, Text and Tag tokens survive into the joined output.
    ''' </summary>
    Private Enum TokenTypeEnum
        ConditionStart
        ConditionEnd
        ConditionTest
        Tag
        Text
        CDataStart
        CDataEnd
    End Enum

    ''' <summary>
    ''' One piece of the tokenised format string. For a Tag, InValue is the text between '&lt;' and
    ''' '&gt;' without the brackets, e.g. 'OCP_NOW_ITEMTITLE'. For Text, InValue grows as plain
    ''' characters are appended to the open token. The class does not override Equals, so the
    ''' IndexOf lookups in OcpProcessStringEx find tokens by reference.
    ''' </summary>
    <DebuggerDisplay("{InValue} ({Type})")>
    Private Class OcpToken
        Property Type As TokenTypeEnum
        Property InValue As String
        ''' <summary>
        ''' Filled only in the second pass of OcpProcessStringEx; for every token that is not a tag
        ''' it is a copy of InValue.
        ''' </summary>
        Property OutValue As String
        Property Position As Integer
        Sub New(pos As Integer, value As String, tokenType As TokenTypeEnum)
            Position = pos
            InValue = value
            Type = tokenType
        End Sub
    End Class

#End Region

#Region " Processing "

    ''' <summary>
    ''' Returns Nothing for a null, empty or whitespace format; otherwise tokenises, filters
    ''' conditions and resolves tags, in that order. files is passed by reference so that resolving
    ''' a tag can add its item's picture file to it. encoding is applied by OcpProcessSubString to
    ''' tag values only; literal text is copied into the result unencoded.
    ''' </summary>
    Public Shared Function OcpProcessStringEx(stringFormat As String, station As OCPStation, simpleFormat As String, ByRef files As List(Of String), encoding As OcpStringEncodingEnum) As String

        If String.IsNullOrWhiteSpace(stringFormat) Then Return Nothing

        Dim result As String

        ' tokens holds the whole format in order. pos counts consumed characters, and curText is
        ' the Text token being extended, or Nothing when the next plain character must start a new
        ' token.
        Dim tokens As New List(Of OcpToken)
        Dim pos As Integer
        Dim curText As OcpToken = Nothing

        ' inCondition lasts from '[(' until the next ']' that is neither escaped nor inside CDATA,
        ' so conditions do not nest: that first ']' closes the block even if another '[(' came in
        ' between. inConditionTest covers only the span from '[(' to ')', in which tags are
        ' gathered as text rather than as Tag tokens.
        Dim inCondition As Boolean
        Dim inConditionTest As Boolean

        ' Set by '<![CDATA[' and cleared by ']]>'. While it is set, '\[' and '\]' keep their
        ' backslash and a lone ']' stays text, but '<OCP_' tags are still turned into Tag tokens
        ' and resolved.
        Dim inCData As Boolean

        'Breaks the input format string into a List of OcpTokens. Non-tag text is combined into a single token
        While Not stringFormat.Length = 0

            ' testText stays True when no branch below claims the input; the first steps
            ' characters are then appended to the open Text token. steps is the number of
            ' characters this iteration consumes.
            Dim testText = True
            Dim steps = 1

            ' Condition start, as in '[(<OCP_NOW_ITEMTYPE>=SONG)text]'. Only '[(' is consumed
            ' here. The tag and comparison after it are collected character by character into a
            ' new Text token, because inConditionTest turns off tag recognition. The ')' then
            ' retypes that token as the ConditionTest.
            If stringFormat.StartsWith("[(<OCP_") Then

                tokens.Add(New OcpToken(pos, "[(", TokenTypeEnum.ConditionStart))
                inCondition = True
                testText = False
                inConditionTest = True
                ' Clearing curText makes the test text start its own token instead of extending
                ' any text written before the '['.
                curText = Nothing
                steps = 2

            ElseIf stringFormat.StartsWith("<OCP_") Then
                ' An '<OCP_' with no '>' anywhere after it is not a tag. This branch then claims
                ' nothing, and its '<' falls through as plain text, one character per iteration.
                If Not inConditionTest Then 'ignore tags included in the "condition test"
                    Dim index = stringFormat.IndexOf(">")

                    If index > -1 Then
                        ' Substring(1, index - 1) keeps only what lies between '<' and '>', so
                        ' '<OCP_NOW_ITEMTITLE/>' becomes 'OCP_NOW_ITEMTITLE/'. OcpProcessSubString
                        ' handles the trailing case character. steps covers the whole tag
                        ' including '>'.
                        tokens.Add(New OcpToken(pos, stringFormat.Substring(1, index - 1), TokenTypeEnum.Tag))
                        curText = Nothing
                        testText = False
                        steps = index + 1
                    End If
                End If

            ElseIf stringFormat.StartsWith(")") Then
                ' The ')' itself is consumed and added nowhere; the text gathered since '[('
                ' becomes the condition test. Outside a condition test, ')' is ordinary text.
                If inConditionTest Then
                    curText.Type = TokenTypeEnum.ConditionTest
                    inConditionTest = False
                    testText = False
                    curText = Nothing
                End If

            ElseIf stringFormat.StartsWith("]]>") Then
                ' Outside CDATA this branch claims nothing. The first ']' of ']]>' is then
                ' appended as text, and the remaining ']>' is handled on the next iteration.
                If inCData Then
                    curText = Nothing
                    tokens.Add(New OcpToken(pos, "]]>", TokenTypeEnum.CDataEnd))
                    testText = False
                    steps = 3
                    inCData = False
                End If
            ElseIf stringFormat.StartsWith("]]") Then

                ' A ']]' not followed by '>' yields one literal ']'. The first bracket is dropped
                ' here; the second is appended by the testText step, because stringFormat is
                ' already shortened and steps is 1. For example 'a]]b' produces 'a]b', and this
                ' ']' never closes a condition.
                stringFormat = stringFormat.Substring(1)
                steps = 1

            ElseIf stringFormat.StartsWith("\[") Then
                If Not inCData Then
                    ' '\[' is an escape. It emits a literal '[' as its own Text token and consumes
                    ' both characters, so '\[(<OCP_...' does not start a condition. The token's
                    ' position is that of the bracket, one past the backslash.
                    tokens.Add(New OcpToken(pos + 1, "[", TokenTypeEnum.Text))
                    testText = False
                    curText = Nothing
                    steps = 2
                End If
            ElseIf stringFormat.StartsWith("\]") Then
                If Not inCData Then
                    ' '\]' likewise emits a literal ']' that cannot close a condition.
                    tokens.Add(New OcpToken(pos + 1, "]", TokenTypeEnum.Text))
                    testText = False
                    curText = Nothing
                    steps = 2
                End If
            ElseIf stringFormat.StartsWith("]") Then
                ' A ']' outside a condition, or inside CDATA, is not claimed and falls through as
                ' plain text.
                If inCondition AndAlso Not inCData Then
                    tokens.Add(New OcpToken(pos, "]", TokenTypeEnum.ConditionEnd))
                    inCondition = False
                    testText = False
                    curText = Nothing
                End If
            ElseIf stringFormat.StartsWith("<![CDATA[") Then
                ' The CDATA opening marker becomes a token of its own and is copied to the output
                ' unchanged; it is recognised whether or not a condition is open.
                tokens.Add(New OcpToken(pos, "<![CDATA[", TokenTypeEnum.CDataStart))
                testText = False
                curText = Nothing
                inCData = True
                steps = "<![CDATA[".Length
            End If

            ' Runs of unclaimed characters accumulate in one Text token. A new token is started
            ' only after a non-text token, because every claiming branch resets curText.
            If testText Then
                If curText Is Nothing Then
                    curText = New OcpToken(pos, "", TokenTypeEnum.Text)
                    tokens.Add(curText)
                End If
                curText.InValue &= stringFormat.Substring(0, steps)
            End If

            ' Every iteration removes at least one character from stringFormat, so the loop always
            ' ends.
            stringFormat = stringFormat.Substring(steps)
            pos += steps
        End While

        ' outTokens receives the tokens outside conditions plus the contents of conditions that
        ' pass. tagCache maps a tag's bracketless text to its resolved value and is shared with
        ' TestCondition.
        Dim outTokens As New List(Of OcpToken)
        Dim tagCache As New Dictionary(Of String, String)

        'Test conditions:
        For i = 0 To tokens.Count - 1

            Dim token = tokens(i)

            Select Case token.Type

                ' Reached for the test token only; the ConditionStart before it has already gone
                ' to outTokens through Case Else.
                Case TokenTypeEnum.ConditionTest

                    ' The end of the block is the first ConditionEnd anywhere after this test;
                    ' with none, every later token belongs to the block. tokenList is a lazy query
                    ' and is evaluated again on each use. tokens is not changed in this loop, so
                    ' each evaluation gives the same tokens.
                    Dim test = TestCondition(token, tagCache, station, simpleFormat, files, encoding)
                    Dim [endToken] = tokens.Where(Function(tk) tokens.IndexOf(tk) > tokens.IndexOf(token) AndAlso tk.Type = TokenTypeEnum.ConditionEnd).FirstOrDefault
                    Dim tokenList As IEnumerable(Of OcpToken)
                    If [endToken] Is Nothing Then
                        tokenList = tokens.Where(Function(tk) tokens.IndexOf(tk) > tokens.IndexOf(token))
                    Else
                        tokenList = tokens.Where(Function(tk) tokens.IndexOf(tk) > tokens.IndexOf(token) AndAlso tokens.IndexOf(tk) < tokens.IndexOf([endToken]))
                    End If

                    ' An empty block leaves i unchanged. Otherwise the block's tokens are copied
                    ' only when the test passed, and in either case the loop skips them. The
                    ' ConditionStart and ConditionEnd tokens still reach outTokens through Case
                    ' Else and are removed later by the type filter.
                    If tokenList.Any Then
                        'add the condition-tested tokens to the token list...

                        If test Then outTokens.AddRange(tokenList)

                        ' Assigning the For variable moves the loop on; Next then advances to the
                        ' token after the block, normally its ConditionEnd.
                        i = tokens.IndexOf(tokenList.Last) 'bypass the tokens that are processed

                    End If

                ' Text, Tag, CDATA marker and condition boundary tokens outside a skipped block
                ' are kept in their original order.
                Case Else

                    outTokens.Add(token)

            End Select

        Next

        'pass one complete - outTokens contains no condition tokens

        'pass two: create the output String by processing the contents of each tag...
        For Each tk In outTokens
            ' Each distinct tag is resolved once, and later copies reuse the cached value. Here
            ' addToFiles is True, so resolving may add a picture to files. A tag first resolved by
            ' TestCondition, which passes False, is taken from the cache and not resolved again.
            Select Case tk.Type
                Case TokenTypeEnum.Tag
                    If tagCache.ContainsKey(tk.InValue) Then
                        tk.OutValue = tagCache(tk.InValue)
                    Else
                        tk.OutValue = OcpProcessSubString(tk.InValue, station, simpleFormat, True, files, encoding)
                        tagCache.Add(tk.InValue, tk.OutValue)
                    End If
                Case Else
                    ' Literal text and CDATA markers are output exactly as written, without the
                    ' requested encoding.
                    tk.OutValue = tk.InValue
            End Select
        Next

        ' The condition tokens are dropped here, so only literal text, CDATA markers and tag
        ' values are joined into the result.
        outTokens = outTokens.Where(Function(tk) {TokenTypeEnum.CDataStart, TokenTypeEnum.CDataEnd, TokenTypeEnum.Text, TokenTypeEnum.Tag}.Contains(tk.Type)).ToList
        result = Join(outTokens.Select(Function(t) t.OutValue).ToArray, "")

        Return result

    End Function

#End Region

#Region " Condition Test "


    ''' <summary>
    ''' Evaluates a condition-test token such as '&lt;OCP_NOW_ITEMTITLE&gt;=Hello' or
    ''' '&lt;OCP_NOW_ITEMTYPE&gt;!=SONG'. The tag is resolved through tagCache or
    ''' OcpProcessSubString, with addToFiles False. The result is compared with the text after the
    ''' operator. Returns False for a null or empty token, a test without '&gt;', a tag of at most
    ''' one character, or an operator other than '=' or '!='.
    ''' </summary>
    Private Shared Function TestCondition(condition As OcpToken, ByRef tagCache As Dictionary(Of String, String), station As OCPStation, simpleFormat As String, ByRef files As List(Of String), encoding As OcpStringEncodingEnum) As Boolean

        If condition?.InValue = "" Then Return False

        ' This is the text up to and including the first '>', with the angle brackets removed:
        ' '<OCP_NOW_ITEMTYPE>=SONG' gives 'OCP_NOW_ITEMTYPE'. Without '>', IndexOf returns -1, the
        ' substring is empty, and the length check returns False.
        Dim inBetweenBrackets = condition.InValue.Substring(0, condition.InValue.IndexOf(">") + 1).Replace("<", "").Replace(">", "")

        If inBetweenBrackets.Length <= 1 Then Return False

        ' Removing the brackets from the whole test and skipping the tag's length leaves the
        ' operator and value, '=SONG' in the example above. Any '<' or '>' inside the comparison
        ' value is removed too.
        Dim comparand = condition.InValue.Replace(">", "").Replace("<", "").Substring(inBetweenBrackets.Length)

        Dim comparerString As String
        Dim test As Boolean

        ' test holds the outcome that makes the condition pass: '=' passes on a match and '!=' on
        ' a mismatch. The comparison value is everything after the operator, so spaces around it
        ' are part of the value.
        If comparand.StartsWith("=") Then
            test = True
            comparerString = comparand.Substring(1)
        ElseIf comparand.StartsWith("!=") Then
            test = False
            comparerString = comparand.Substring(2)
        Else
            Return False
        End If

        ' Only the last underscore-separated part, the field name, is used below.
        ' 'OCP_NOW_ITEMTYPE' and 'OCP_NOW_MEDIA_ITEMTYPE' both end in 'ITEMTYPE', so both get the
        ' numeric comparison.
        Dim tgParts = inBetweenBrackets.Split("_"c)

        If tgParts.Count = 0 Then
            Return False
        Else

            Dim subString As String

            ' The cache key has the same form as a Tag token's InValue, so a value resolved here
            ' is reused when the same tag appears in the output.
            If tagCache.ContainsKey(inBetweenBrackets) Then
                subString = tagCache(inBetweenBrackets)
            Else
                subString = OcpProcessSubString(inBetweenBrackets, station, simpleFormat, False, files, encoding)
                tagCache.Add(inBetweenBrackets, subString)
            End If

            ' For ITEMTYPE, the resolved value is read with Val and checked against the numbers
            ' that the comparison name maps to below. '=SONG' passes when the tag yields '7', and
            ' '!=SONG' passes for any other value.
            Select Case tgParts.Last.ToUpper

                Case "ITEMTYPE" 'special case: string cut from tag name converted to ID value for test...

                    ' Comparison names are matched in upper case. A numeric comparand counts only
                    ' if it is one of the numbers listed, so '=5' falls to Case Else and tests for
                    ' 0.
                    Select Case comparerString.ToUpper
                        Case "SONG", "TRACK", "AUTOTRACK", "7"
                            Return (Val(subString) = 7) = test
                        Case "ADVERT", "AD", "SPOTSET", "4", "SPOT"
                            Return (Val(subString) = 4) = test
                        Case "JINGLE", "RCART", "ID", "LINK", "3"
                            Return (Val(subString) = 3) = test
                        Case "NEWS", "NEWSAUDIO", "NEWSSTORY", "42", "41"
                            ' Any of the NEWS names matches a value of 41, 42 or 43.
                            Return (Val(subString) = 42 OrElse Val(subString) = 41 OrElse Val(subString) = 43) = test
                        Case "CART", "HDITEM", "BASICITEM", "BASICMEDIAITEM", "2"
                            Return (Val(subString) = 2) = test
                        Case "VOICE", "VOICELINK", "VOICECUSTOM", "VCUSTOM", "9"
                            Return (Val(subString) = 9) = test
                        Case Else
                            ' Any other comparison name matches a value of 0, which is also what
                            ' Val returns for empty or non-numeric text.
                            Return ((Val(subString) = 0) OrElse (Val(subString) = 0)) = test
                    End Select

                Case Else

                    ' Every other field is compared as text, ignoring case. The resolved value has
                    ' already had OcpProcessSubString's case suffix and encoding applied.
                    Return (subString.ToUpper = comparerString.ToUpper) = test

            End Select

        End If

    End Function

#End Region

#Region " Write Tags to Files "

    ''' <summary>
    ''' Writes the tag catalogue as a '.txt' listing and a '.json' serialisation beside the given
    ''' path. Write failures go to ___BRDebug.AppendException2 and are not rethrown, so one file can
    ''' be written while the other fails.
    ''' </summary>
    Public Shared Sub WriteTagsFile(file As String, tags As List(Of OcpTagGroup))

        ' Any extension is dropped and the folder is kept, so 'out\tags.dat' gives 'out\tags.txt'
        ' and 'out\tags.json'.
        file = IO.Path.Combine(IO.Path.GetDirectoryName(file), IO.Path.GetFileNameWithoutExtension(file))
        WriteTagsFileText(file & ".txt", tags)

        Try
            ' JsonConvert serialises the group tree with its default settings.
            IO.File.WriteAllText(file & ".json", JsonConvert.SerializeObject(tags))
        Catch ex As Exception
            ___BRDebug.AppendException2(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Flattens the tree depth first. Each group writes a '----- Title -----' line followed by its
    ''' items and nested groups. Each item writes its name padded to 40 characters, then ': ', then
    ''' its tag with '###' replaced by 'NOW'. For example, 'Item Title' padded to 40 is followed by
    ''' ': &lt;OCP_NOW_ITEMTITLE&gt;'.
    ''' </summary>
    Private Shared Sub WriteTagsFileText(file As String, tags As List(Of OcpTagGroup))

        ' The lambda calls itself through the AppendTags variable to handle nested groups. This
        ' works because the variable is assigned before the lambda first runs. IsGroup decides
        ' whether the item is cast to OcpTagGroup or to OcpTagGroupItem.
        Dim AppendTags As Action(Of OcpTagGroupBase, StringBuilder) = Sub(item, text)
                                                                          If item.IsGroup Then
                                                                              Dim group As OcpTagGroup = item
                                                                              text.AppendLine("----- " & group.Title & " -----")
                                                                              For Each i In group.Items
                                                                                  AppendTags(i, text)
                                                                              Next

                                                                          Else
                                                                              Dim t As OcpTagGroupItem = item
                                                                              ' PadRight(40) lines up the colons for names of up
                                                                              ' to 40 characters; longer names push the colon
                                                                              ' further right.
                                                                              text.AppendLine($"{t.Name.PadRight(40)}: {t.Tag.Replace("###", "NOW")}")

                                                                          End If
                                                                      End Sub


        Dim builder As New StringBuilder(1024)
        For Each i In tags
            AppendTags(i, builder)
        Next
        Try
            IO.File.WriteAllText(file, builder.ToString)
        Catch ex As Exception
            ___BRDebug.AppendException2(ex)
        End Try

    End Sub
#End Region


    ''' <summary>
    ''' Builds the tag catalogue as a tree of OcpTagGroup objects. Hand-written entries put '###' in
    ''' the selector position of '&lt;OCP_..._FIELD&gt;', which WriteTagsFileText shows as NOW.
    ''' SPECIAL entries are complete tags. The last group is filled by reflection over OcpLogItem
    ''' and OcpMediaItem properties. The top level holds, in order, general, media item,
    ''' show/presenter, special and advanced; every other group is nested.
    ''' </summary>
    Public Shared Function GetTagsList() As List(Of OcpTagGroup)


        Dim result As New List(Of OcpTagGroup)

        ' The general group is added to result before it is filled. The list holds the same
        ' reference, so items added afterwards still appear.
        Dim general As New OcpTagGroup(OCPResources.GeneralTagsText)
        general.IsExpanded = True
        result.Add(general)
        general.Items.Add(New OcpTagGroupItem("Item Title", String.Format("<OCP_{0}_ITEMTITLE>", "###")))
        general.Items.Add(New OcpTagGroupItem("Artist Names", String.Format("<OCP_{0}_ARTISTNAMES>", "###")))
        general.Items.Add(New OcpTagGroupItem("Artist Name 1", String.Format("<OCP_{0}_ARTISTNAME_1>", "###")))
        general.Items.Add(New OcpTagGroupItem("Artist Name 2", String.Format("<OCP_{0}_ARTISTNAME_2>", "###")))
        general.Items.Add(New OcpTagGroupItem("Artist Name 3", String.Format("<OCP_{0}_ARTISTNAME_3>", "###")))

        ' The item-type and extended-information groups are nested inside general, not added to
        ' result.
        Dim mediaItemType As New OcpTagGroup(MediaResources.ItemTypeText)
        mediaItemType.Items.Add(New OcpTagGroupItem("Item Type (Number)", String.Format("<OCP_{0}_ITEMTYPE>", "###")))
        mediaItemType.Items.Add(New OcpTagGroupItem("Item Type (Name)", String.Format("<OCP_{0}_ITEMTYPENAME>", "###")))
        mediaItemType.Items.Add(New OcpTagGroupItem("Item Type (data)", String.Format("<OCP_{0}_ITEMTYPEDESCRIPTION_3>", "###")))
        mediaItemType.Items.Add(New OcpTagGroupItem("Item Type & Category", String.Format("<OCP_{0}_ITEMTYPECATEGORY>", "###")))
        general.Items.Add(mediaItemType)

        Dim extendedInfo As New OcpTagGroup(OCPResources.ExtendedInformationTagsText)

        extendedInfo.Items.Add(New OcpTagGroupItem("Reference Date/Time", String.Format("<OCP_{0}_REFERENCEDATETIME>", "###")))

        extendedInfo.Items.Add(New OcpTagGroupItem("Picture Filename", String.Format("<OCP_{0}_PICTUREFILENAME>", "###")))
        extendedInfo.Items.Add(New OcpTagGroupItem("Item Number", String.Format("<OCP_{0}_ITEMNUMBER>", "###")))
        extendedInfo.Items.Add(New OcpTagGroupItem("Item Title Number", String.Format("<OCP_{0}_ITEMTITLENUMBER>", "###")))

        extendedInfo.Items.Add(New OcpTagGroupItem("Artist Number 1", String.Format("<OCP_{0}_ARTISTNUMBER_1>", "###")))
        extendedInfo.Items.Add(New OcpTagGroupItem("Artist Number 2", String.Format("<OCP_{0}_ARTISTNUMBER_2>", "###")))
        extendedInfo.Items.Add(New OcpTagGroupItem("Artist Number 3", String.Format("<OCP_{0}_ARTISTNUMBER_3>", "###")))

        extendedInfo.Items.Add(New OcpTagGroupItem("Actual End Type", String.Format("<OCP_{0}_ACTUALENDTYPE>", "###")))
        extendedInfo.Items.Add(New OcpTagGroupItem("Actual End Type Description 1", String.Format("<OCP_{0}_ACTUALENDTYPEDESCRIPTION_1>", "###")))
        extendedInfo.Items.Add(New OcpTagGroupItem("Scheduled End Type", String.Format("<OCP_{0}_SCHEDULEDENDTYPE>", "###")))
        extendedInfo.Items.Add(New OcpTagGroupItem("Scheduled End Type Description 1", String.Format("<OCP_{0}_SCHEDULEDENDTYPEDESCRIPTION_1>", "###")))

        extendedInfo.Items.Add(New OcpTagGroupItem("Item Date", String.Format("<OCP_{0}_ITEMDATE>", "###")))
        extendedInfo.Items.Add(New OcpTagGroupItem("Estimated Start Date/Time XML", String.Format("<OCP_{0}_ESTIMATEDSTARTDATETIMEXML>", "###")))
        extendedInfo.Items.Add(New OcpTagGroupItem("Estimated End Date/Time XML", String.Format("<OCP_{0}_ESTIMATEDENDDATETIMEXML>", "###")))
        extendedInfo.Items.Add(New OcpTagGroupItem("Estimated Start Date/Time GMT XML", String.Format("<OCP_{0}_ESTIMATEDSTARTDATETIMEGMTXML>", "###")))
        extendedInfo.Items.Add(New OcpTagGroupItem("Estimated End Date/Time GMT XML", String.Format("<OCP_{0}_ESTIMATEDENDDATETIMEGMTXML>", "###")))
        extendedInfo.Items.Add(New OcpTagGroupItem("Estimated Start Date/Time UTC ", String.Format("<OCP_{0}_ESTIMATEDSTARTDATETIMEUTC>", "###")))
        extendedInfo.Items.Add(New OcpTagGroupItem("Estimated End Date/Time UTC", String.Format("<OCP_{0}_ESTIMATEDENDDATETIMEUTC>", "###")))
        extendedInfo.Items.Add(New OcpTagGroupItem("Duration Secs", String.Format("<OCP_{0}_DURATIONSECS>", "###")))
        extendedInfo.Items.Add(New OcpTagGroupItem("Duration Trimmed", String.Format("<OCP_{0}_DURATIONTRIMMED>", "###")))
        extendedInfo.Items.Add(New OcpTagGroupItem("Estimated Length", String.Format("<OCP_{0}_ESTIMATEDLENGTH>", "###")))
        extendedInfo.Items.Add(New OcpTagGroupItem("Estimated Length String", String.Format("<OCP_{0}_ESTIMATEDLENGTHSTRING>", "###")))
        extendedInfo.Items.Add(New OcpTagGroupItem("Estimated Length MS", String.Format("<OCP_{0}_ESTIMATEDLENGTHMS>", "###")))
        extendedInfo.Items.Add(New OcpTagGroupItem("Scheduled Length", String.Format("<OCP_{0}_SCHEDULEDLENGTH>", "###")))
        extendedInfo.Items.Add(New OcpTagGroupItem("Scheduled Length String", String.Format("<OCP_{0}_SCHEDULEDLENGTHSTRING>", "###")))
        extendedInfo.Items.Add(New OcpTagGroupItem("Scheduled Length MS", String.Format("<OCP_{0}_SCHEDULEDLENGTHMS>", "###")))

        extendedInfo.Items.Add(New OcpTagGroupItem("Scheduled End Type Description 1", String.Format("<OCP_{0}_SCHEDULEDENDTYPEDESCRIPTION_1>", "###")))

        extendedInfo.Items.Add(New OcpTagGroupItem("Item Reference", String.Format("<OCP_{0}_ITEMREFERENCE>", "###")))
        extendedInfo.Items.Add(New OcpTagGroupItem("Myriad Schedule Reference", String.Format("<OCP_{0}_MYRSCHEDULERREFERENCE>", "###")))
        extendedInfo.Items.Add(New OcpTagGroupItem("External Scheduler Reference", String.Format("<OCP_{0}_EXTSCHEDULERREFERENCE>", "###")))

        extendedInfo.Items.Add(New OcpTagGroupItem("XML", String.Format("<OCP_{0}_XML>", "###")))



        general.Items.Add(extendedInfo)

        Dim mediItems As New OcpTagGroup(MediaResources.MediaItemText)
        mediItems.IsExpanded = True
        ' Tags with a MEDIA part go through the CART/MEDIA branch of OcpProcessSubString, which
        ' reads the field from the log item's media item rather than from the log item.
        mediItems.Items.Add(New OcpTagGroupItem("Media ID", String.Format("<OCP_{0}_MEDIA_MEDIAID>", "###")))
        mediItems.Items.Add(New OcpTagGroupItem("Media Item Title", String.Format("<OCP_{0}_MEDIA_ITEMTITLE>", "###")))
        mediItems.Items.Add(New OcpTagGroupItem("Media Item Album Title", String.Format("<OCP_{0}_MEDIA_ALBUMTITLE>", "###")))
        mediItems.Items.Add(New OcpTagGroupItem("Media Item Artist Name 1", String.Format("<OCP_{0}_MEDIA_ARTISTNAME_1>", "###")))
        mediItems.Items.Add(New OcpTagGroupItem("Media Item Description 1", String.Format("<OCP_{0}_MEDIA_ITEMDESCRIPTION_1>", "###")))
        mediItems.Items.Add(New OcpTagGroupItem("Media Item Year", String.Format("<OCP_{0}_MEDIA_YEAR>", "###")))
        result.Add(mediItems)


        Dim cattype As New OcpTagGroup(OCPResources.ItemTypeContentTypeTagsText)
        cattype.Items.Add(New OcpTagGroupItem("Media Item Type (Number)", String.Format("<OCP_{0}_MEDIA_ITEMTYPE>", "###")))
        cattype.Items.Add(New OcpTagGroupItem("Media Item Type (Name)", String.Format("<OCP_{0}_MEDIA_ITEMTYPENAME>", "###")))
        cattype.Items.Add(New OcpTagGroupItem("Media Item Type (data)", String.Format("<OCP_{0}_ITEMTYPEDESCRIPTION_3>", "###")))
        cattype.Items.Add(New OcpTagGroupItem("Media Item Type & Category", String.Format("<OCP_{0}_MEDIA_ITEMTYPECATEGORY>", "###")))

        cattype.Items.Add(New OcpTagGroupItem("Media Item Content Type Number", String.Format("<OCP_{0}_MEDIA_CONTENTTYPENUMBER>", "###")))
        cattype.Items.Add(New OcpTagGroupItem("Media Item Content Type Info", String.Format("<OCP_{0}_MEDIA_CONTENTTYPEINFO>", "###")))
        cattype.Items.Add(New OcpTagGroupItem("Media Item Category Number", String.Format("<OCP_{0}_MEDIA_CATEGORYNUMBER>", "###")))
        cattype.Items.Add(New OcpTagGroupItem("Media Item Category 1 name", String.Format("<OCP_{0}_MEDIA_CATEGORYNAME1>", "###")))
        cattype.Items.Add(New OcpTagGroupItem("Media Item Category names", String.Format("<OCP_{0}_MEDIA_CATEGORYNAMES>", "###")))

        cattype.Items.Add(New OcpTagGroupItem("Media Item Scheduling Type name", String.Format("<OCP_{0}_MEDIA_TYPENAME>", "###")))
        cattype.Items.Add(New OcpTagGroupItem("Media Item Gender name", String.Format("<OCP_{0}_MEDIA_GENDERNAME>", "###")))
        cattype.Items.Add(New OcpTagGroupItem("Media Item Era name", String.Format("<OCP_{0}_MEDIA_ERANAME>", "###")))

        mediItems.Items.Add(cattype)


        Dim mediatiming As New OcpTagGroup(OCPResources.TimingTagsText)
        mediatiming.Items.Add(New OcpTagGroupItem("Media Item Media Length", String.Format("<OCP_{0}_MEDIA_AUDIOLENGTH>", "###")))

        mediatiming.Items.Add(New OcpTagGroupItem("Media Item Intro Start", String.Format("<OCP_{0}_MEDIA_INTROSTART>", "###")))
        mediatiming.Items.Add(New OcpTagGroupItem("Media Item Intro Mid", String.Format("<OCP_{0}_MEDIA_INTROMID>", "###")))
        mediatiming.Items.Add(New OcpTagGroupItem("Media Item Intro End", String.Format("<OCP_{0}_MEDIA_INTROEND>", "###")))
        mediatiming.Items.Add(New OcpTagGroupItem("Media Item Intro Length", String.Format("<OCP_{0}_MEDIA_INTROLENGTH>", "###")))
        mediatiming.Items.Add(New OcpTagGroupItem("Media Item Hook Start", String.Format("<OCP_{0}_MEDIA_HOOKSTART>", "###")))
        mediatiming.Items.Add(New OcpTagGroupItem("Media Item Hook End", String.Format("<OCP_{0}_MEDIA_HOOKEND>", "###")))
        mediatiming.Items.Add(New OcpTagGroupItem("Media Item Hook Length", String.Format("<OCP_{0}_MEDIA_HOOKLENGTH>", "###")))

        mediatiming.Items.Add(New OcpTagGroupItem("Media Item Loop Start", String.Format("<OCP_{0}_MEDIA_LOOPSTART>", "###")))
        mediatiming.Items.Add(New OcpTagGroupItem("Media Item Loop End", String.Format("<OCP_{0}_MEDIA_LOOPEND>", "###")))
        mediatiming.Items.Add(New OcpTagGroupItem("Media Item Loop Number Loops", String.Format("<OCP_{0}_MEDIA_LOOPNUMBERLOOPS>", "###")))
        mediatiming.Items.Add(New OcpTagGroupItem("Media Item Loop Play To End", String.Format("<OCP_{0}_MEDIA_LOOPPLAYTOEND>", "###")))

        mediatiming.Items.Add(New OcpTagGroupItem("Media Item Extro", String.Format("<OCP_{0}_MEDIA_EXTRO>", "###")))
        mediatiming.Items.Add(New OcpTagGroupItem("Media Item Total Length", String.Format("<OCP_{0}_MEDIA_TOTALLENGTH>", "###")))


        mediItems.Items.Add(mediatiming)

        Dim mediatimingAlt As New OcpTagGroup(OCPResources.TimingAlternateTagsText)

        'Start
        mediatimingAlt.Items.Add(New OcpTagGroupItem("Media Item Intro Start String", String.Format("<OCP_{0}_MEDIA_INTROSTARTSTRING>", "###")))
        mediatimingAlt.Items.Add(New OcpTagGroupItem("Media Item Intro Start MS", String.Format("<OCP_{0}_MEDIA_INTROSTARTMS>", "###")))
        'mixpoint
        mediatimingAlt.Items.Add(New OcpTagGroupItem("Media Item Intro Mid String", String.Format("<OCP_{0}_MEDIA_INTROMIDSTRING>", "###")))
        mediatimingAlt.Items.Add(New OcpTagGroupItem("Media Item Intro Mid MS", String.Format("<OCP_{0}_MEDIA_INTROMIDMS>", "###")))
        'end
        mediatimingAlt.Items.Add(New OcpTagGroupItem("Media Item Intro End String", String.Format("<OCP_{0}_MEDIA_INTROENDSTRING>", "###")))
        mediatimingAlt.Items.Add(New OcpTagGroupItem("Media Item Intro End MS", String.Format("<OCP_{0}_MEDIA_INTROENDMS>", "###")))
        'length
        mediatimingAlt.Items.Add(New OcpTagGroupItem("Media Item Intro Length String", String.Format("<OCP_{0}_MEDIA_INTROLENGTHSTRING>", "###")))
        mediatimingAlt.Items.Add(New OcpTagGroupItem("Media Item Intro Length MS", String.Format("<OCP_{0}_MEDIA_INTROLENGTHMS>", "###")))

        'Start
        mediatimingAlt.Items.Add(New OcpTagGroupItem("Media Item Hook Start String", String.Format("<OCP_{0}_MEDIA_HOOKSTARTSTRING>", "###")))
        mediatimingAlt.Items.Add(New OcpTagGroupItem("Media Item Hook Start MS", String.Format("<OCP_{0}_MEDIA_HOOKSTARTMS>", "###")))
        'end
        mediatimingAlt.Items.Add(New OcpTagGroupItem("Media Item Hook End String", String.Format("<OCP_{0}_MEDIA_HOOKENDSTRING>", "###")))
        mediatimingAlt.Items.Add(New OcpTagGroupItem("Media Item Hook End MS", String.Format("<OCP_{0}_MEDIA_HOOKENDMS>", "###")))
        'length
        mediatimingAlt.Items.Add(New OcpTagGroupItem("Media Item Hook Length String", String.Format("<OCP_{0}_MEDIA_HOOKLENGTHSTRING>", "###")))
        mediatimingAlt.Items.Add(New OcpTagGroupItem("Media Item Hook Length MS", String.Format("<OCP_{0}_MEDIA_HOOKLENGTHMS>", "###")))

        'Start
        mediatimingAlt.Items.Add(New OcpTagGroupItem("Media Item Extro String", String.Format("<OCP_{0}_MEDIA_EXTROSTRING>", "###")))
        mediatimingAlt.Items.Add(New OcpTagGroupItem("Media Item Extro MS", String.Format("<OCP_{0}_MEDIA_EXTROMS>", "###")))
        'length
        mediatimingAlt.Items.Add(New OcpTagGroupItem("Media Item Total Length String", String.Format("<OCP_{0}_MEDIA_TOTALLENGTHSTRING>", "###")))
        mediatimingAlt.Items.Add(New OcpTagGroupItem("Media Item Total Length MS", String.Format("<OCP_{0}_MEDIA_TOTALLENGTHMS>", "###")))

        mediItems.Items.Add(mediatimingAlt)

        Dim mExtendedInfo As New OcpTagGroup(OCPResources.ExtendedInformationTagsText)

        mExtendedInfo.Items.Add(New OcpTagGroupItem("Media Item End Type", String.Format("<OCP_{0}_MEDIA_ENDTYPE>", "###")))
        mExtendedInfo.Items.Add(New OcpTagGroupItem("Media Item End Type Description 1", String.Format("<OCP_{0}_MEDIA_ENDTYPEDESCRIPTION_1>", "###")))
        mExtendedInfo.Items.Add(New OcpTagGroupItem("Media Item Text Colour", String.Format("<OCP_{0}_MEDIA_TEXTCOLOUR>", "###")))
        mExtendedInfo.Items.Add(New OcpTagGroupItem("Media Item Back Colour", String.Format("<OCP_{0}_MEDIA_BACKCOLOUR>", "###")))
        mExtendedInfo.Items.Add(New OcpTagGroupItem("Media Item URL", String.Format("<OCP_{0}_MEDIA_URL>", "###")))
        mExtendedInfo.Items.Add(New OcpTagGroupItem("Media Item Custom Field 1", String.Format("<OCP_{0}_MEDIA_CUSTOMFIELD_1>", "###")))
        mExtendedInfo.Items.Add(New OcpTagGroupItem("Media Item Custom Field 2", String.Format("<OCP_{0}_MEDIA_CUSTOMFIELD_2>", "###")))
        mExtendedInfo.Items.Add(New OcpTagGroupItem("Media Item Custom Field 3", String.Format("<OCP_{0}_MEDIA_CUSTOMFIELD_3>", "###")))
        mExtendedInfo.Items.Add(New OcpTagGroupItem("Media Item Last Modified Date", String.Format("<OCP_{0}_MEDIA_LASTMODIFIEDDATE>", "###")))
        mExtendedInfo.Items.Add(New OcpTagGroupItem("Media Item Last Modified Time", String.Format("<OCP_{0}_MEDIA_LASTMODIFIEDTIME>", "###")))
        mExtendedInfo.Items.Add(New OcpTagGroupItem("Media Item Online Store Reference", String.Format("<OCP_{0}_MEDIA_ONLINESTOREREFERENCE>", "###")))
        mExtendedInfo.Items.Add(New OcpTagGroupItem("Media Item Kill Date", String.Format("<OCP_{0}_MEDIA_KILLDATE>", "###")))
        mExtendedInfo.Items.Add(New OcpTagGroupItem("Media Item Picture Filename", String.Format("<OCP_{0}_MEDIA_PICTUREFILENAME>", "###")))
        mExtendedInfo.Items.Add(New OcpTagGroupItem("Media Item Number Pictures", String.Format("<OCP_{0}_MEDIA_NUMBERPICTURES>", "###")))
        mExtendedInfo.Items.Add(New OcpTagGroupItem("Media Item Media File Exists", String.Format("<OCP_{0}_MEDIA_AUDIOFILEEXISTS>", "###")))
        mExtendedInfo.Items.Add(New OcpTagGroupItem("Media Item Media Filename", String.Format("<OCP_{0}_MEDIA_AUDIOFILENAME>", "###")))
        mExtendedInfo.Items.Add(New OcpTagGroupItem("Media Item Media File Type", String.Format("<OCP_{0}_MEDIA_AUDIOFILETYPE>", "###")))
        mExtendedInfo.Items.Add(New OcpTagGroupItem("Media Item Media Format", String.Format("<OCP_{0}_MEDIA_AUDIOFORMAT>", "###")))

        mExtendedInfo.Items.Add(New OcpTagGroupItem("Media Item XML", String.Format("<OCP_{0}_MEDIA_XML>", "###")))

        mediItems.Items.Add(mExtendedInfo)

        Dim mCopyr As New OcpTagGroup(Localisation.My.Resources.GeneralResources.CopyrightText)
        mCopyr.Items.Add(New OcpTagGroupItem("Media Item ISRC", String.Format("<OCP_{0}_MEDIA_ISRC>", "###")))
        mCopyr.Items.Add(New OcpTagGroupItem("Media Item Product Title", String.Format("<OCP_{0}_MEDIA_PRODUCTTITLE>", "###")))
        mCopyr.Items.Add(New OcpTagGroupItem("Media Item Music Title", String.Format("<OCP_{0}_MEDIA_MUSICTITLE>", "###")))
        mCopyr.Items.Add(New OcpTagGroupItem("Media Item Record Label", String.Format("<OCP_{0}_MEDIA_RECORDLABEL>", "###")))
        mCopyr.Items.Add(New OcpTagGroupItem("Media Item Record Number", String.Format("<OCP_{0}_MEDIA_RECORDNUMBER>", "###")))
        mCopyr.Items.Add(New OcpTagGroupItem("Media Item Composer", String.Format("<OCP_{0}_MEDIA_COMPOSER>", "###")))
        mCopyr.Items.Add(New OcpTagGroupItem("Media Item Performer", String.Format("<OCP_{0}_MEDIA_PERFORMER>", "###")))
        mCopyr.Items.Add(New OcpTagGroupItem("Media Item Promoter", String.Format("<OCP_{0}_MEDIA_PROMOTER>", "###")))
        mCopyr.Items.Add(New OcpTagGroupItem("Media Item Publisher", String.Format("<OCP_{0}_MEDIA_PUBLISHER>", "###")))
        mCopyr.Items.Add(New OcpTagGroupItem("Media Item Copyright Code", String.Format("<OCP_{0}_MEDIA_COPYRIGHTCODE>", "###")))
        mCopyr.Items.Add(New OcpTagGroupItem("Media Item Copyright Total Duration", String.Format("<OCP_{0}_MEDIA_COPYRIGHTTOTALDURATION>", "###")))
        mCopyr.Items.Add(New OcpTagGroupItem("Media Item Copyright Music Duration", String.Format("<OCP_{0}_MEDIA_COPYRIGHTMUSICDURATION>", "###")))
        mCopyr.Items.Add(New OcpTagGroupItem("Media Item Copyright Custom Field 1", String.Format("<OCP_{0}_MEDIA_COPYRIGHTCUSTOMFIELD_1>", "###")))
        mCopyr.Items.Add(New OcpTagGroupItem("Media Item Copyright Custom Field 2", String.Format("<OCP_{0}_MEDIA_COPYRIGHTCUSTOMFIELD_2>", "###")))
        mCopyr.Items.Add(New OcpTagGroupItem("Media Item Copyright Custom Field 3", String.Format("<OCP_{0}_MEDIA_COPYRIGHTCUSTOMFIELD_3>", "###")))
        mCopyr.Items.Add(New OcpTagGroupItem("Media Item Copyright Custom Field 4", String.Format("<OCP_{0}_MEDIA_COPYRIGHTCUSTOMFIELD_4>", "###")))

        mediItems.Items.Add(mCopyr)

        Dim mNotes As New OcpTagGroup(Localisation.My.Resources.GeneralResources.NotesText)

        mNotes.Items.Add(New OcpTagGroupItem("Media Item Studio Notes", String.Format("<OCP_{0}_MEDIA_STUDIONOTES>", "###")))
        mNotes.Items.Add(New OcpTagGroupItem("Media Item Digital Radio Notes", String.Format("<OCP_{0}_MEDIA_DRNOTES>", "###")))
        mNotes.Items.Add(New OcpTagGroupItem("Media Item Web Notes", String.Format("<OCP_{0}_MEDIA_WEBNOTES>", "###")))
        mNotes.Items.Add(New OcpTagGroupItem("Media Item Social Media Notes", String.Format("<OCP_{0}_MEDIA_SOCIALNOTES>", "###")))

        mediItems.Items.Add(mNotes)

        Dim showPresenter As New OcpTagGroup(OCPResources.ShowPresenterTagsText)

        ' Show and presenter entries are complete SPECIAL tags with no selector. They are answered
        ' by station.GetSpecialElementByName, not from a log item.
        showPresenter.Items.Add(New OcpTagGroupItem("Show Reference", "<OCP_SPECIAL_SHOWREFERENCE>"))
        showPresenter.Items.Add(New OcpTagGroupItem("Show Name ('Clock Name')", "<OCP_SPECIAL_SHOWNAME>"))
        showPresenter.Items.Add(New OcpTagGroupItem("Show Title ('Clock Title')", "<OCP_SPECIAL_SHOWTITLE>"))
        showPresenter.Items.Add(New OcpTagGroupItem("User Login Name", "<OCP_SPECIAL_USERLOGINNAME>"))
        showPresenter.Items.Add(New OcpTagGroupItem("User Full Name", "<OCP_SPECIAL_USERFULLNAME>"))
        showPresenter.Items.Add(New OcpTagGroupItem("Presenter Login Name", "<OCP_SPECIAL_PRESENTERLOGINNAME>"))
        showPresenter.Items.Add(New OcpTagGroupItem("Presenter Full Name", "<OCP_SPECIAL_PRESENTERFULLNAME>"))
        showPresenter.Items.Add(New OcpTagGroupItem("Presenters Names", "<OCP_SPECIAL_PRESENTERS>"))

        result.Add(showPresenter)

        Dim special As New OcpTagGroup(OCPResources.SpecialTagsText)
        special.Items.Add(New OcpTagGroupItem("Current Date/Time", "<OCP_SPECIAL_CURRENTDATETIME>"))
        special.Items.Add(New OcpTagGroupItem("Current Date/Time XML", "<OCP_SPECIAL_CURRENTDATETIMEXML>"))
        special.Items.Add(New OcpTagGroupItem("Now Hour 24", "<OCP_SPECIAL_NOWHOUR24>"))
        special.Items.Add(New OcpTagGroupItem("Now Hour 12", "<OCP_SPECIAL_NOWHOUR12>"))
        ' Date tags carry a format pattern after the keyword. OcpProcessSubString passes
        ' everything after 'SPECIAL_', for example 'NOW_ddd,dd MMM yyyy HH:mm', as the element
        ' name.
        special.Items.Add(New OcpTagGroupItem("Now ddd, dd MMM yyyy HH:NN", "<OCP_SPECIAL_NOW_ddd,dd MMM yyyy HH:mm>"))
        special.Items.Add(New OcpTagGroupItem("Next Hour 24", "<OCP_SPECIAL_NEXTHOUR24>"))
        special.Items.Add(New OcpTagGroupItem("Next Hour 12", "<OCP_SPECIAL_NEXTHOUR12>"))
        special.Items.Add(New OcpTagGroupItem("Next ddd, dd MMM yyyy HH:NN", "<OCP_SPECIAL_NEXT_ddd,dd MMM yyyy HH:mm>"))
        special.Items.Add(New OcpTagGroupItem("Next day ddd, dd MMM yyyy HH:NN", "<OCP_SPECIAL_NEXTDAY_ddd,dd MMM yyyy HH:mm>"))
        special.Items.Add(New OcpTagGroupItem("GMT Hour 24", "<OCP_SPECIAL_GMTHOUR24>"))
        special.Items.Add(New OcpTagGroupItem("GMT Hour 12", "<OCP_SPECIAL_GMTHOUR12>"))
        special.Items.Add(New OcpTagGroupItem("GMT ddd, dd MMM yyyy HH:NN", "<OCP_SPECIAL_GMT_ddd,dd MMM yyyy HH:mm>"))
        special.Items.Add(New OcpTagGroupItem("Last Update Number", "<OCP_SPECIAL_LASTUPDATENUMBER>"))
        special.Items.Add(New OcpTagGroupItem("Last Social Reference", "<OCP_SPECIAL_LASTSOCIALREFERENCE>"))
        special.Items.Add(New OcpTagGroupItem("Last Social Post", "<OCP_SPECIAL_LASTSOCIALPOST>"))
        special.Items.Add(New OcpTagGroupItem("No Picture Filename", "<OCP_SPECIAL_NOPICTUREFILENAME>"))
        special.Items.Add(New OcpTagGroupItem("On-Air Computer (Location Id)", "<OCP_SPECIAL_ONAIRLOCATIONID>"))
        special.Items.Add(New OcpTagGroupItem("On-Air Computer (Location Name)", "<OCP_SPECIAL_ONAIRLOCATIONNAME>"))
        special.Items.Add(New OcpTagGroupItem("On-Air Computer (Network Name)", "<OCP_SPECIAL_ONAIRNETWORKNAME>"))
        special.Items.Add(New OcpTagGroupItem("Station Name", "<OCP_SPECIAL_STATIONNAME>"))
        special.Items.Add(New OcpTagGroupItem("Station Tagline", "<OCP_SPECIAL_STATIONTAGLINE>"))
        special.Items.Add(New OcpTagGroupItem("Station Call Sign", "<OCP_SPECIAL_STATIONCALLSIGN>"))

        result.Add(special)

        ' The advanced group holds one sub-group per reflected type and is added to result once
        ' its log-item sub-group is attached.
        Dim extra As New OcpTagGroup(OCPResources.AdvancedTagsText)


        ''expanded reflection bits...

        ' log items first

        Dim MediaLogItem As New OcpTagGroup(DatabaseResources.LogItemText)
        extra.Items.Add(MediaLogItem)
        result.Add(extra)

        ' Each property of OcpLogItem becomes a catalogue entry. GetAccessors returns public
        ' accessors, and only those returning a value are used. A read-write property therefore
        ' contributes through its getter, and a write-only property contributes nothing.
        Dim properties As List(Of PropertyInfo) = OcpLogItem.GetProperties

        Dim items As New List(Of Tuple(Of String, String))

        For Each prop In properties

            Dim accessors = From acc In prop.GetAccessors Where acc.ReturnType IsNot GetType(Void)

            For Each acc As MethodInfo In accessors

                ' Parameters flagged In (ParameterInfo.IsIn), in declaration order, decide whether
                ' the tag carries numbered argument slots.
                Dim accParams = From p In acc.GetParameters Where p.IsIn Order By p.Position


                If accParams.Any Then

                    ' properties with parameters:

                    Dim tag = String.Format("<OCP_{0}_", "###") & prop.Name.ToUpper

                    ' Each such parameter adds a numbered slot. A property ArtistName with In
                    ' parameters of Int32 and String gets the tag '<OCP_###_ARTISTNAME_1_2>' and
                    ' the label 'ArtistName (System.Int32, System.String)'. ProcessTags later
                    ' reads those underscore parts back as call arguments.
                    For i = 1 To accParams.Count
                        tag &= "_" & i
                    Next

                    tag &= ">"

                    Dim aText = prop.Name & " ("

                    aText &= Join(accParams.Select(Function(p) p.ParameterType.ToString).ToArray, ", ")

                    aText &= ")"

                    items.Add(New Tuple(Of String, String)(aText, tag))

                Else

                    ' properties without parameters:                

                    items.Add(New Tuple(Of String, String)(prop.Name, String.Format("<OCP_{0}_{1}>", "###", prop.Name.ToUpper)))

                End If

            Next

        Next

        ' Entries that PropertyTagComparer treats as equal are removed. The rest are ordered by
        ' label with String.Compare and copied into the group.
        items = items.Distinct(New PropertyTagComparer).ToList

        items.Sort(Function(a, b) String.Compare(a.Item1, b.Item1))

        For Each i In items
            MediaLogItem.Items.Add(New OcpTagGroupItem(i.Item1, i.Item2))
        Next

        ' The list is emptied and reused for the media item properties.
        items.Clear()

        Dim MediaTrackItem As New OcpTagGroup(MediaResources.MediaItemText)
        extra.Items.Add(MediaTrackItem)

        properties = OcpMediaItem.GetProperties

        For Each prop In properties

            Dim accessors = From acc In prop.GetAccessors Where acc.ReturnType IsNot GetType(Void)

            For Each acc As MethodInfo In accessors

                Dim accParams = From p In acc.GetParameters Where p.IsIn Order By p.Position


                If accParams.Any Then

                    ' properties with parameters:

                    Dim tag = String.Format("<OCP_{0}_MEDIA_", "###") & prop.Name.ToUpper

                    For i = 1 To accParams.Count
                        tag &= "_" & i
                    Next

                    tag &= ">"

                    Dim aText = prop.Name & " ("

                    aText &= Join(accParams.Select(Function(p) p.ParameterType.ToString).ToArray, ", ")

                    aText &= ")"

                    items.Add(New Tuple(Of String, String)(aText, tag))

                Else

                    ' properties without parameters:                

                    items.Add(New Tuple(Of String, String)(prop.Name, String.Format("<OCP_{0}_MEDIA_{1}>", "###", prop.Name.ToUpper)))

                End If

            Next

        Next

        items = items.Distinct(New PropertyTagComparer).ToList
        items.Sort(Function(a, b) String.Compare(a.Item1, b.Item1))

        For Each i In items
            MediaTrackItem.Items.Add(New OcpTagGroupItem(i.Item1, i.Item2))
        Next

        Return result

    End Function

#Region " OCP String Conversion "

    ''' <summary>
    ''' The actual processed string for OcpProcessString after the preprocessing.
    ''' Necissary for OcpProcessStringEx to call itself recursively without any
    ''' of the artist/title exceptions for RST conversion
    ''' </summary>
    ''' <param name="stringFormat"></param>
    ''' <param name="station"></param>
    ''' <param name="simpleFormat"></param>
    ''' <param name="files"></param>
    ''' <param name="stringEncoding"></param>
    ''' <returns></returns>
    Public Shared Function OcpProcessString(stringFormat As String, station As OCPStation, Optional simpleFormat As String = "", Optional ByRef files As List(Of String) = Nothing, Optional stringEncoding As OcpStringEncodingEnum = OcpStringEncodingEnum.None) As String
        ' OcpProcessSubString calls back into this method for SIMPLETEXT tags with an empty
        ' simpleFormat, so a simple format is expanded at most one level deep.
        Return OcpProcessStringEx(stringFormat, station, simpleFormat, files, stringEncoding)
    End Function

    ' This takes a string in the form of an OCP string, and converts it to a string of real data based on the output from a particular station and log entry
    ' the station variable contains the station data, including the current log entry pointer data
    ' following that is a list of ocp sub strings that will be provided a real value
    ' this will be done by calling OcpProcessSubString for each sub string whilst building the return string
    ' the final return will be the string output
    ' the reason for this loop is that during the processing of the ocp sub strings we may encounter a change in log entry,
    ' which may subsequently result in the continuing processing of the entire string with the new log entry in context.
    ' A change of log entry may occur on the advance of log entry within the processing of "We Meant To Play" Song Available On Air, and the Voice Verbose Time
    Public Shared Function OcpProcessSubString(subString As String, station As OCPStation, simpleFormat As String, addToFiles As Boolean, ByRef files As List(Of String), encoding As OcpStringEncodingEnum) As String

        ' endPosition receives from ParseLine where each segment ended; a value of 0 or less is
        ' taken to mean that no further segment follows.
        Dim endPosition As Long
        ' For 'OCP_NEXT2_MEDIA_ARTISTNAME_1' the code expects auxOcpField 'NEXT2', auxItemField
        ' 'MEDIA_ARTISTNAME_1', itemField 'MEDIA', and number read with Val from the segment after
        ' that.
        Dim auxOcpField As String = ""
        Dim itemField As String = ""
        Dim auxItemField As String = ""

        Dim item As LogItem
        Dim xItem As OcpLogItem = Nothing

        Dim posit As Integer
        Dim position As Long
        Dim number As Integer

        ' default settings for trimming string
        Dim caseConversion As VbStrConv = 0

        ' stationId falls back to 0 without a station. The NOW, NEXT, PREV and SPECIAL paths and
        ' the named fields still read from station, so they require one.
        Dim stationId As Integer

        If station Is Nothing Then
            stationId = 0
        Else
            stationId = station.StationId
        End If

        ' check for case changing characters at the end of subString
        Select Case Right(subString, 1)
            Case "/"
                caseConversion = vbUpperCase
                subString = Left(subString, Len(subString) - 1)
            Case "\"
                caseConversion = vbLowerCase
                subString = Left(subString, Len(subString) - 1)
            Case "^"
                caseConversion = vbProperCase
                subString = Left(subString, Len(subString) - 1)
        End Select

        ' When characters 5 to 7, just after 'OCP_', read 'SIM', everything from character 5
        ' becomes the selector and itemField is fixed to 'SIMPLETEXT'. Only a selector of exactly
        ' 'SIMPLETEXT' is expanded later; a tag like 'OCP_SIMPLE' returns its own text.
        If Mid(subString, 5, 3) <> "SIM" Then
            'expect the format of the string to be: <OCP_RELSELECTOR_NAMEOFTAG...>

            position = 5

            ' Callers pass the tag without its '<' (the tokeniser and TestCondition both strip
            ' it), so character 5 is the first one after 'OCP_'.
            auxOcpField = ParseLine(subString, CInt(position), "_", endPosition, True, True)
            ' we expect 1 to 4 characters for the relative item position selector:
            '  NOW    - Current live item
            '  NEXT#  - a future item # ahead of now, max is to NEXT100
            '  PREV#  - a previous item # behind now, max is to PREV100
            '  COMMENT- Current uplink comment
            '  ITEM#  - a prticular item, if FIRST then use the first log item
            '  SIMPLE - reserved for internal simple processing

            'pos+1 so that we get pos after the closing underscore
            position = endPosition + 1
            ' auxItemField keeps the whole remainder, underscores included, because the MEDIA
            ' branch and ProcessTags read their own arguments from it.
            auxItemField = Mid(subString, CInt(position))

            itemField = ParseLine(subString, CInt(position), "_", endPosition, True, True)

            ' When ParseLine reports no end for the field segment, there is no number segment and
            ' number stays 0.
            If endPosition > 0 Then
                position = endPosition + 1
                number = CInt(Val(ParseLine(subString, CInt(position), "_", endPosition, True, True)))
            Else
                number = 0
            End If
        Else
            auxOcpField = Mid(subString, 5)
            itemField = "SIMPLETEXT"
            number = 0
        End If

        ' get the item type selector field format "NOW"," Next#", "PREV#", "COMMENT" and "ITEM#"

        Select Case Left(auxOcpField, 3)

            ' A station without a current item leaves xItem Nothing. The tag then falls to the
            ' final Case Else and returns its own text.
            Case "NOW"

                ' Get the Item at the Now playing point
                ' change in log item
                xItem = station.CurrentItem

            Case "NEX"

                ' work out what the next desired item is
                posit = Val(Mid(auxOcpField, 5))
                If posit <= 0 Then posit = 1
                xItem = station.GetNextItem(posit - 1)

            Case "PRE"

                ' work out what the desired previous item is
                posit = Val(Mid(auxOcpField, 5))
                If posit <= 0 Then posit = 1
                xItem = station.GetPreviousItem(posit - 1)

            ' COMMENT leaves xItem Nothing and matches no case in the final selector switch, so
            ' the tag returns its own text.
            Case "COM"

                ' not implemented yet

            Case "SIM"

                ' simple processing
                xItem = Nothing

            ' SPECIAL tags need no log item; the Else branch answers them from
            ' station.GetSpecialElementByName.
            Case "SPE"

                ' special processing
                xItem = Nothing

            Case Else

                xItem = Nothing

        End Select

        If Not xItem Is Nothing Then

            ' process the commands bases on the current details in the xItem log entry
            ' check the type of data being requested and present the appropriate information

            ' add the item file to the files list
            If addToFiles Then

                item = xItem
                item.MediaItem = xItem.MediaItem
                If Not item.MediaItem Is Nothing AndAlso item.MediaItem.ImageLocations.Any Then OcpAddFileToList(files, item.MediaItem.ImageLocations.First.Location, True)

            End If

            ' The named fields in this Select return their value directly and skip both the case
            ' suffix and the encoding. Only fields reaching Case Else are converted and encoded.
            Select Case itemField

                Case "REFERENCESTRING"
                    subString = xItem.Reference

                Case "CARTNUMBER"
                    subString = xItem.MediaId

                ' Starts from the station's missing-image file name and replaces it with the first
                ' image location's file name, without its directory, when the media item has
                ' images.
                Case "PICTUREFILENAME"
                    If number = 0 Then number = 1
                    subString = station.Settings.MissingImageFilename
                    If Not xItem.MediaItem Is Nothing AndAlso xItem.MediaItem.ImageLocations.Any Then
                        item = xItem
                        item.MediaItem = xItem.MediaItem
                        If item.MediaItem.ImageLocations.Any Then
                            subString = IO.Path.GetFileName(item.MediaItem.ImageLocations.First.Location)
                        End If
                    End If

                ' Gives the media item's PictureBase64 text when it has images; otherwise the
                ' missing-image file name.
                Case "PICTUREBASE64"
                    If number = 0 Then number = 1
                    subString = station.Settings.MissingImageFilename
                    If Not xItem.MediaItem Is Nothing AndAlso xItem.MediaItem.ImageLocations.Any Then
                        subString = xItem.MediaItem.PictureBase64
                    End If


                Case "DURATIONSECS"
                    ' TotalSeconds becomes text and is converted back with CInt, which rounds to a
                    ' whole number, so 185.6 seconds gives '186'.
                    subString = Trim(CStr(CInt(xItem.EffectiveMainLength.TotalSeconds.ToString)))

                Case "DURATIONTRIMMED"
                    ' Builds h:mm:ss, m:ss or :ss by inserting parts in front of ':' and the
                    ' two-digit seconds. 3725 s gives '1', ':', '02', ':', '05', joined as
                    ' '1:02:05'. 125 s gives '2:05' and 45 s gives ':45'. The leading hours or
                    ' minutes are not zero-padded.
                    Dim parts As New List(Of String)
                    parts.Add(":")
                    parts.Add(xItem.EffectiveMainLength.Seconds.ToString("D2"))
                    If xItem.EffectiveMainLength >= TimeSpan.FromHours(1) Then
                        parts.Insert(0, xItem.EffectiveMainLength.Minutes.ToString("D2"))
                        parts.Insert(0, ":")
                        parts.Insert(0, xItem.EffectiveMainLength.Hours)
                    ElseIf xItem.EffectiveMainLength >= TimeSpan.FromMinutes(1) Then
                        parts.Insert(0, xItem.EffectiveMainLength.Minutes)
                    End If
                    subString = Join(parts.ToArray, Nothing)

                Case "NOTES"

                    ' log note in log table which tracks on log
                    subString = If(xItem.Notes.Select(Function(n) n).FirstOrDefault?.Notes, "")

                Case "ARTISTS"
                    subString = xItem.ArtistNames
                    If station.Settings.RemoveArtistTitleChevrons Then subString = RemoveTextInChevrons(subString)

                Case "ITEMTYPENAME"
                    subString = xItem.ItemType.ToString

                Case "ITEMTYPECATEGORY"
                    ' The item-type description is followed by Information(2) as invariant text,
                    ' with negative values shown as 0.
                    subString = xItem.ItemTypeDescription(Common6.ItemDescriptionTypeEnum.ItemTypeOnly) & ToInvariantString(Math.Max(0, xItem.Information(2)))

                Case Else
                    ' now dissect the media item tag.

                    Select Case UCase(itemField)

                        Case "CART", "MEDIA"
                            ' CART, MEDIA, HDITEM

                            If Not xItem.MediaItem Is Nothing Then

                                ' posit is where the field name starts in auxItemField, just past
                                ' 'CART_' (6) or 'MEDIA_' (7), so 'MEDIA_ARTISTNAME_1' gives info
                                ' 'ARTISTNAME_1'. Without a media item the value is empty.
                                posit = If(UCase(itemField) = "CART", 6, 7)

                                ' Get the item from the MediaItem Class
                                Dim info As String = UCase(Mid(auxItemField, posit))

                                Select Case info

                                    ' NUMBER and REFERENCE both return MediaId.
                                    Case "NUMBER"
                                        ' NUMBER            - HD item number
                                        subString = xItem.MediaItem.MediaId

                                    Case "REFERENCE"
                                        ' REFERENCE         - HD item reference string
                                        subString = xItem.MediaItem.MediaId

                                    Case "ARTISTS"
                                        subString = xItem.MediaItem.ArtistNames
                                        If station.Settings.RemoveArtistTitleChevrons Then
                                            subString = RemoveTextInChevrons(subString)
                                        End If

                                    ' Category and attribute names are looked up in the station's
                                    ' attribute set. When the item has no such attribute or the
                                    ' lookup finds none, Exit Select leaves subString holding the
                                    ' incoming tag text. That text is then case-converted and
                                    ' encoded like any value.
                                    Case "CATEGORYNAME", "CATEGORYNAME1"
                                        ' CATEGORYNAME / CATEGORYNAME1       - first category name
                                        Dim attId = My.Application.MyriadDatabase.GetStationAttributesId(stationId)

                                        Dim catNumber = xItem.MediaItem.GetAttributeNumbers(attId, AttributeTypeInfo.AttributesTypeEnum.AttCategory)
                                        ' CATEGORYNAME uses the first category number and
                                        ' CATEGORYNAME2 the second; fewer numbers than needed ends
                                        ' the case early.
                                        If Not HasItems(catNumber) OrElse catNumber.Count < 1 Then Exit Select

                                        Dim cat = My.Application.MyriadDatabase.GetStationAttribute(attId, xItem.MediaItem.ItemType, AttributeTypeInfo.AttributesTypeEnum.AttCategory, catNumber.Item(0))
                                        If cat Is Nothing Then Exit Select
                                        subString = cat.Description

                                    Case "CATEGORYNAME2"
                                        ' CATEGORYNAME2       - second category name

                                        Dim attId = My.Application.MyriadDatabase.GetStationAttributesId(stationId)

                                        Dim catNumber = xItem.MediaItem.GetAttributeNumbers(attId, AttributeTypeInfo.AttributesTypeEnum.AttCategory)
                                        If Not HasItems(catNumber) OrElse catNumber.Count < 2 Then Exit Select

                                        Dim cat = My.Application.MyriadDatabase.GetStationAttribute(attId, xItem.MediaItem.ItemType, AttributeTypeInfo.AttributesTypeEnum.AttCategory, catNumber.Item(1))
                                        If cat Is Nothing Then Exit Select
                                        subString = cat.Description

                                    Case "CATEGORYNAMES"
                                        ' CATEGORYNAMES - all category names

                                        Dim attId = My.Application.MyriadDatabase.GetStationAttributesId(stationId)

                                        ' Category numbers without an attribute record are
                                        ' skipped, so the list can be shorter than the item's
                                        ' categories. With none found, the joined result is an
                                        ' empty string.
                                        Dim catNumbers = xItem.MediaItem.GetAttributeNumbers(attId, AttributeTypeInfo.AttributesTypeEnum.AttCategory)
                                        If Not HasItems(catNumbers) Then Exit Select

                                        ' Every category number is looked up, and the names of those
                                        ' found are joined with ", ".
                                        Dim cats = catNumbers.Select(Function(c) My.Application.MyriadDatabase.GetStationAttribute(attId, xItem.MediaItem.ItemType, AttributeTypeInfo.AttributesTypeEnum.AttCategory, c)).Where(Function(c) c IsNot Nothing).ToList()

                                        subString = Join(cats.Select(Function(c) c.Description).ToArray, ", ")

                                    Case "TYPENAME"
                                        ' TYPENAME          - scheduling type name
                                        Dim attId = My.Application.MyriadDatabase.GetStationAttributesId(stationId)

                                        ' TYPENAME, GENDERNAME and ERANAME use only the first
                                        ' attribute of their kind; a number of 0 or less means
                                        ' none is set.
                                        Dim attNumber = xItem.MediaItem.GetFirstAttribute(attId, AttributeTypeInfo.AttributesTypeEnum.AttType)
                                        If attNumber <= 0 Then Exit Select

                                        Dim att = My.Application.MyriadDatabase.GetStationAttribute(attId, xItem.MediaItem.ItemType, AttributeTypeInfo.AttributesTypeEnum.AttType, attNumber)
                                        If att Is Nothing Then Exit Select
                                        subString = att.Description

                                    Case "GENDERNAME"
                                        ' GENDERNAME        - music gender name
                                        Dim attId = My.Application.MyriadDatabase.GetStationAttributesId(stationId)
                                        Dim attNumber = xItem.MediaItem.GetFirstAttribute(attId, AttributeTypeInfo.AttributesTypeEnum.AttGender)
                                        If attNumber <= 0 Then Exit Select
                                        Dim typ = My.Application.MyriadDatabase.GetStationAttribute(attId, xItem.MediaItem.ItemType, AttributeTypeInfo.AttributesTypeEnum.AttGender, attNumber)
                                        If typ Is Nothing Then Exit Select
                                        subString = typ.Description

                                    Case "ERANAME"
                                        ' ERANAME           - music era name
                                        Dim attId = My.Application.MyriadDatabase.GetStationAttributesId(stationId)
                                        Dim attNumber = xItem.MediaItem.GetFirstAttribute(attId, AttributeTypeInfo.AttributesTypeEnum.AttEra)
                                        If attNumber <= 0 Then Exit Select
                                        Dim att = My.Application.MyriadDatabase.GetStationAttribute(attId, xItem.MediaItem.ItemType, AttributeTypeInfo.AttributesTypeEnum.AttEra, attNumber)
                                        If att Is Nothing Then Exit Select
                                        subString = att.Description

                                    ' Both spellings return the first item description. The '_1'
                                    ' form can match because info keeps its underscores.
                                    Case "DESCRIPTION", "DESCRIPTION_1"
                                        ' DESCRIPTION_1     - first free format item description
                                        subString = xItem.MediaItem.ItemDescription

                                    ' The cue-point cases below share one rule: a value whose
                                    ' absolute length is zero counts as unset. Unset values give
                                    ' '--:--:--' for the STRING names and an empty string for the
                                    ' others. Several cases format with TimeSpan.ToString, which
                                    ' shows 83.5 s as '00:01:23.5000000'.
                                    Case "AUDIOLENGTH"
                                        ' AUDIOLENGTH       - the item audio length in seconds
                                        subString = xItem.MediaItem.MediaLength.Length.TotalSeconds.ToString

                                    Case "AUDIOLENGTHSTRING"
                                        ' AUDIOLENGTHSTRING - the item audio length

                                        If xItem.MediaItem.MediaLength.Length > TimeSpan.Zero Then
                                            subString = xItem.MediaItem.MediaLength.Length.TotalSeconds.ToString
                                        Else
                                            subString = "--:--:--"
                                        End If

                                    Case "AUDIOLENGTHMS"
                                        ' AUDIOLENGTH       - the item audio length in ms
                                        subString = xItem.MediaItem.MediaLength.Length.TotalMilliseconds.ToString


                                    Case "INTROSTART"
                                        ' INTROSTART        - Intro Start
                                        If xItem.MediaItem.Intro.Start.Duration() > TimeSpan.Zero Then
                                            subString = xItem.MediaItem.Intro.Start.ToString
                                        Else
                                            subString = ""
                                        End If

                                    Case "INTROSTARTSTRING"
                                        ' INTROSTARTSTRING  - Intro Start in time string
                                        If xItem.MediaItem.Intro.Start.Duration() > TimeSpan.Zero Then
                                            subString = xItem.MediaItem.Intro.Start.ToString
                                        Else
                                            subString = "--:--:--"
                                        End If

                                    Case "INTROSTARTMS"
                                        ' INTROSTART        - Intro Start in milliseconds from start
                                        If xItem.MediaItem.Intro.Start.Duration() > TimeSpan.Zero Then
                                            subString = xItem.MediaItem.Intro.Start.TotalMilliseconds.ToString
                                        Else
                                            subString = ""
                                        End If


                                    Case "INTROMID"
                                        ' INTROMID          - Intro Cue Point in seconds
                                        If xItem.MediaItem.Intro.Middle.Duration() > TimeSpan.Zero Then
                                            subString = xItem.MediaItem.Intro.Middle.TotalSeconds.ToString
                                        Else
                                            subString = ""
                                        End If

                                    Case "INTROMIDSTRING"
                                        ' INTROMIDSTRING    - Intro Cue Point in time string
                                        If xItem.MediaItem.Intro.Middle.Duration() > TimeSpan.Zero Then
                                            subString = xItem.MediaItem.Intro.Middle.ToString
                                        Else
                                            subString = "--:--:--"
                                        End If

                                    Case "INTROMIDMS"
                                        ' INTROMIDMS        - Intro Cue Point in milliseconds
                                        If xItem.MediaItem.Intro.Middle.Duration() > TimeSpan.Zero Then
                                            subString = xItem.MediaItem.Intro.Middle.TotalMilliseconds.ToString
                                        Else
                                            subString = ""
                                        End If

                                    Case "INTROEND"
                                        ' INTROEND          - Intro End
                                        If xItem.MediaItem.Intro.End.Duration() > TimeSpan.Zero Then
                                            subString = xItem.MediaItem.Intro.End.TotalSeconds.ToString
                                        Else
                                            subString = ""
                                        End If

                                    Case "INTROENDSTRING"
                                        ' INTROENDSTRING    - Intro End
                                        If xItem.MediaItem.Intro.End.Duration() > TimeSpan.Zero Then
                                            subString = xItem.MediaItem.Intro.End.ToString
                                        Else
                                            subString = "--:--:--"
                                        End If

                                    Case "INTROENDMS"
                                        ' INTROENDMS        - Intro End in milliseconds
                                        If xItem.MediaItem.Intro.End.Duration() > TimeSpan.Zero Then
                                            subString = xItem.MediaItem.Intro.End.TotalMilliseconds.ToString
                                        Else
                                            subString = ""
                                        End If

                                    Case "INTROLENGTH"
                                        ' INTROLENGTH       - Intro length in seconds
                                        If xItem.MediaItem.Intro.Length.Duration() > TimeSpan.Zero Then
                                            subString = xItem.MediaItem.Intro.Length.TotalSeconds.ToString
                                        Else
                                            subString = ""
                                        End If

                                    Case "INTROLENGTHSTRING"
                                        ' INTROLENGTH       - Intro length as time string
                                        If xItem.MediaItem.Intro.Length.Duration() > TimeSpan.Zero Then
                                            subString = xItem.MediaItem.Intro.Length.ToString
                                        Else
                                            subString = "--:--:--"
                                        End If

                                    Case "INTROLENGTHMS"
                                        ' INTROLENGTH       - Intro length in milliseconds
                                        If xItem.MediaItem.Intro.Length.Duration() > TimeSpan.Zero Then
                                            subString = xItem.MediaItem.Intro.Length.TotalMilliseconds.ToString
                                        Else
                                            subString = ""
                                        End If

                                    Case "HOOKSTART"
                                        ' HOOKSTART         - Hook Start in seconds from start
                                        If xItem.MediaItem.Hook.Start.Duration() > TimeSpan.Zero Then
                                            subString = xItem.MediaItem.Hook.Start.TotalSeconds.ToString
                                        Else
                                            subString = ""
                                        End If

                                    Case "HOOKSTARTSTRING"
                                        ' HOOKSTARTSTRING   - Hook Start Time String
                                        If xItem.MediaItem.Hook.Start.Duration() > TimeSpan.Zero Then
                                            subString = xItem.MediaItem.Hook.Start.ToString
                                        Else
                                            subString = "--:--:--"
                                        End If

                                    Case "HOOKSTARTMS"
                                        ' HOOKSTART         - Hook Start in milliseconds from start
                                        If xItem.MediaItem.Hook.Start.Duration() > TimeSpan.Zero Then
                                            subString = xItem.MediaItem.Hook.Start.TotalMilliseconds.ToString
                                        Else
                                            subString = ""
                                        End If

                                    Case "HOOKEND"
                                        ' HOOKEND           - Hook End Time
                                        If xItem.MediaItem.Hook.End.Duration() > TimeSpan.Zero Then
                                            subString = xItem.MediaItem.Hook.End.TotalSeconds.ToString
                                        Else
                                            subString = ""
                                        End If

                                    Case "HOOKENDSTRING"
                                        ' HOOKENDSTRING     - Hook End Time
                                        If xItem.MediaItem.Hook.End.Duration() > TimeSpan.Zero Then
                                            subString = xItem.MediaItem.Hook.End.TotalSeconds.ToString
                                        Else
                                            subString = "--:--:--"
                                        End If

                                    Case "HOOKENDMS"
                                        ' HOOKEND           - Hook End Time in milliseconds
                                        If xItem.MediaItem.Hook.End.Duration() > TimeSpan.Zero Then
                                            subString = xItem.MediaItem.Hook.End.TotalMilliseconds.ToString
                                        Else
                                            subString = ""
                                        End If


                                    Case "HOOKLENGTH"
                                        ' HOOKLENGTH        - Hook length in seconds
                                        If xItem.MediaItem.Hook.Length.Duration() > TimeSpan.Zero Then
                                            subString = xItem.MediaItem.Hook.Length.TotalSeconds.ToString
                                        Else
                                            subString = ""
                                        End If

                                    Case "HOOKLENGTHSTRING"
                                        ' HOOKLENGTH        - Hook length
                                        If xItem.MediaItem.Hook.Length.Duration() > TimeSpan.Zero Then
                                            subString = xItem.MediaItem.Hook.Length.TotalSeconds.ToString
                                        Else
                                            subString = "--:--:--"
                                        End If

                                    Case "HOOKLENGTHMS"
                                        ' HOOKLENGTH        - Hook length in milliseconds
                                        If xItem.MediaItem.Hook.Length.Duration() > TimeSpan.Zero Then
                                            subString = xItem.MediaItem.Hook.Length.TotalMilliseconds.ToString
                                        Else
                                            subString = ""
                                        End If

                                    Case "EXTRO"
                                        ' Extro             - Extro Start in seconds from start
                                        If xItem.MediaItem.Extro.Start.Duration() > TimeSpan.Zero Then
                                            subString = xItem.MediaItem.Extro.Start.TotalSeconds.ToString
                                        Else
                                            subString = ""
                                        End If

                                    Case "EXTROSTRING"
                                        ' EXTROSTRING       - Extro Start Time String
                                        If xItem.MediaItem.Extro.Start.Duration() > TimeSpan.Zero Then
                                            ' RoundUpToSecond runs before formatting with
                                            ' 'hh\:mm\:ss', so this form never shows fractions of
                                            ' a second.
                                            subString = RoundUpToSecond(xItem.MediaItem.Extro.Start).ToString("hh\:mm\:ss")
                                        Else
                                            subString = "--:--:--"
                                        End If

                                    Case "EXTROMS"
                                        ' EXTROMS           - Extro Start in milliseconds
                                        If xItem.MediaItem.Extro.Start.Duration() > TimeSpan.Zero Then
                                            subString = xItem.MediaItem.Extro.Start.TotalMilliseconds.ToString
                                        Else
                                            subString = ""
                                        End If

                                    Case "ITEMTYPENAME"
                                        ' ITEMTYPENAME      - human readable string of item type
                                        subString = xItem.MediaItem.ItemType.ToString

                                    Case "ITEMTYPECATEGORY"
                                        ' Unlike the log-item version, the number comes from the
                                        ' media item's category for this station, again with
                                        ' negative values shown as 0.
                                        subString = xItem.MediaItem.ItemTypeDescription(Common6.ItemDescriptionTypeEnum.ItemTypeOnly) & ToInvariantString(Math.Max(0, xItem.MediaItem.CategoryNumber(stationId)))

                                    Case "AUDIOFORMAT"
                                        ' MEDIA_AUDIOFORMAT

                                        subString = If(xItem?.MediaItem?.AudioFormat?.Description, "")

                                    Case "STUDIONOTES", "NOTES"
                                        ' Among the media item's notes of the media type that are
                                        ' valid now, the one with the latest StartDateTime wins.
                                        ' Chevron text is then removed if the station asks for it.
                                        subString = If(xItem.MediaItem.Notes.Where(Function(n) n.NoteType = NoteType.NotesTypeEnum.media AndAlso n.IsValidNow).OrderByDescending(Function(n) n.StartDateTime).FirstOrDefault?.Notes, "")

                                        If station.Settings.RemoveArtistTitleChevrons Then
                                            subString = RemoveTextInChevrons(subString)
                                        End If


                                    Case "DABNOTES", "DRNOTES"
                                        ' DABNOTES and DRNOTES both read notes of type other.
                                        ' SOCIALNOTES reads story notes and WEBNOTES reads web
                                        ' notes, each by the same latest-valid rule.
                                        subString = If(xItem.MediaItem.Notes.Where(Function(n) n.NoteType = NoteType.NotesTypeEnum.other AndAlso n.IsValidNow).OrderByDescending(Function(n) n.StartDateTime).FirstOrDefault?.Notes, "")

                                        If station.Settings.RemoveArtistTitleChevrons Then
                                            subString = RemoveTextInChevrons(subString)
                                        End If

                                    Case "SOCIALNOTES"
                                        subString = If(xItem.MediaItem.Notes.Where(Function(n) n.NoteType = NoteType.NotesTypeEnum.story AndAlso n.IsValidNow).OrderByDescending(Function(n) n.StartDateTime).FirstOrDefault?.Notes, "")
                                        If station.Settings.RemoveArtistTitleChevrons Then
                                            subString = RemoveTextInChevrons(subString)
                                        End If

                                    Case "WEBNOTES"
                                        ' WEBNOTES          
                                        subString = If(xItem.MediaItem.Notes.Where(Function(n) n.NoteType = NoteType.NotesTypeEnum.web AndAlso n.IsValidNow).OrderByDescending(Function(n) n.StartDateTime).FirstOrDefault?.Notes, "")
                                        If station.Settings.RemoveArtistTitleChevrons Then
                                            subString = RemoveTextInChevrons(subString)
                                        End If

                                    Case Else
                                        ' Any other media field is passed to ProcessTags with its
                                        ' underscore arguments, which calls the matching member on
                                        ' the media item. NoValueString is '', so a missing value
                                        ' stays empty.
                                        subString = ProcessTags(xItem.MediaItem, station, "<OCP_" & Mid(auxItemField, posit), "<OCP", "")

                                End Select

                            Else
                                subString = ""
                            End If


                        Case Else

                            ' Fields with no CART or MEDIA part are read by name from the log item
                            ' itself. auxItemField keeps any numbered arguments, so 'ARTISTNAME_2'
                            ' is passed on whole.
                            subString = ProcessTags(xItem, station, "<OCP_" & auxItemField, "<OCP")

                    End Select

                    ' adjust the case of the string
                    If caseConversion <> 0 Then subString = StrConv(subString, caseConversion)

                    ' Empty values are not encoded. URL encoding uses WebUtility.UrlEncode and XML
                    ' uses XmlEncode. JavaScript uses HttpUtility.JavaScriptStringEncode, which
                    ' escapes quotes and control characters but adds no surrounding quotes.
                    If subString > "" Then

                        Select Case encoding

                            Case OcpStringEncodingEnum.Url
                                subString = System.Net.WebUtility.UrlEncode(subString)

                            Case OcpStringEncodingEnum.XmlString
                                subString = XmlEncode(subString)

                            Case OcpStringEncodingEnum.JavaScriptString
                                subString = System.Web.HttpUtility.JavaScriptStringEncode(subString)

                        End Select

                    End If

            End Select

        Else
            ' process the command based on just the data in the raw logfile... no other processing of data occurs
            ' check the type of data being requested and present the appropriate information

            ' the item selector has returned a value
            ' we are looking for a data entry which was not selected...
            ' this may be text to cover missing data
            ' this may be a channel selector
            ' or this may be a simple sardine processing request

            Select Case auxOcpField

                ' Expands the simpleFormat template in place of the tag. The nested call gets an
                ' empty simpleFormat, so a SIMPLETEXT tag inside it resolves to Nothing instead of
                ' recursing again, and it applies encoding to its own tags.
                Case "SIMPLETEXT"
                    ' Simple text within the sardine has been identified
                    ' for the simple text we just drop it back in the string
                    ' process it to produce the return string

                    ' If we are looking in the No_Info_Available string / channel name string, then we need to do the replacements here
                    subString = OcpProcessString(simpleFormat, station, "", files, encoding)

                ' Everything after 'SPECIAL_' becomes the element name, so date tags keep their
                ' format text. The result is trimmed before case conversion and encoding.
                Case "SPECIAL" ' for additional tags
                    ' for any non simple text

                    subString = Trim(station.GetSpecialElementByName(auxItemField))

                    ' adjust the case of the string
                    If caseConversion <> 0 Then subString = StrConv(subString, caseConversion)

                    Select Case encoding

                        Case OcpStringEncodingEnum.Url
                            subString = System.Net.WebUtility.UrlEncode(subString)

                        Case OcpStringEncodingEnum.XmlString
                            subString = XmlEncode(subString)

                        Case OcpStringEncodingEnum.JavaScriptString
                            subString = System.Web.HttpUtility.JavaScriptStringEncode(subString)

                        Case Else
                            subString = subString

                    End Select

                ' Any other selector returns the tag text it received, minus the case suffix. This
                ' covers COMMENT, unknown selectors, and NOW, NEXT or PREV when no item is found.
                ' For example, 'OCP_PREV5_ITEMTITLE' yields 'OCP_PREV5_ITEMTITLE' if
                ' GetPreviousItem(4) returns Nothing.
                Case Else

            End Select

        End If

        ' and return the newly finished string
        OcpProcessSubString = subString

    End Function

    ''' <summary>
    ''' Replaces each tag in SectionText that starts with SectionHeader by the value of the member
    ''' of Item with the same name, read by late binding. Returns Nothing when Item is Nothing or
    ''' either text is empty, and otherwise the text after all replacements. Members that fail or
    ''' return an empty value give NoValueString.
    ''' </summary>
    Public Shared Function ProcessTags(Item As Object, station As OCPStation, SectionText As String, SectionHeader As String, Optional NoValueString As String = "") As String
        ' this is a very generic function to go through an object, get the tag value, and insert it back into the string
        ' this will process fields with multiple ??_??_??? items in the OCP tag...
        ' For removing Artist and Title Chevrons by default the Artist name itself cannot Not includr the chevron </> or >
        Dim Pos1 As Integer
        Dim Pos2 As Integer
        Dim Prefix As String
        Dim Value As String
        Dim Tag As String
        Dim Temp As String
        Dim TagAttribute() As String = Nothing
        Dim ParmSet() As Object = Nothing

        If Item Is Nothing Then Exit Function
        If SectionText = "" Or SectionHeader = "" Then Exit Function
        ' The header is completed to begin with '<' and end with '_', so '<OCP' becomes '<OCP_'.
        ' The InStr search uses compare mode 1, text comparison, so the match ignores case. Each
        ' pass searches again from the start of the rewritten text.
        If Left(SectionHeader, 1) <> "<" Then SectionHeader = "<" & SectionHeader
        If Right(SectionHeader, 1) <> "_" Then SectionHeader = SectionHeader & "_"

        ' find the first instance of the section header
        Pos1 = InStr(1, SectionText, SectionHeader, 1)

        ' main loop...process each instance of the tag...
        Do While (Pos1 <> 0)

            ' reset TagAttributes for next pass
            TagAttribute = Nothing
            ' Both arrays are reset so that a tag without arguments does not reuse the previous
            ' tag's parameters.
            ParmSet = Nothing

            ' now drop off the first part of the text, up to the beginning of the tag
            Prefix = Left(SectionText, Pos1 - 1)

            ' get the tag
            Tag = ParseLine(SectionText, Pos1, ">", Pos2, False, False)

            ' Prefix and Temp are the text before and after the tag, so the value can be spliced
            ' in between them. When ParseLine reports no end, nothing is kept after the tag.
            If Pos2 > 0 Then
                Temp = Mid(SectionText, Pos2 + 1)
            Else
                Temp = ""
            End If

            ' have we got a value to work with ?
            If Tag > "" Then

                ' drop off the first part of the tag
                Tag = Mid(Tag, Len(SectionHeader) + 1)

                ' if this is still terminated by the "/" then drop it off too...
                If Right(Tag, 1) = "/" Then Tag = Left(Tag, Len(Tag) - 1)

                ' check to see if there are any other tags to be passed with this tag
                ' check to see if the tag has any attributes and spit them off here...

                Pos2 = InStr(Tag, "_")
                ' Underscores after the member name carry arguments: 'ARTISTNAME_1' splits into
                ' Tag 'ARTISTNAME' and attributes {'1'}.
                If Pos2 <> 0 Then
                    TagAttribute = Split(Mid(Tag, Pos2 + 1), "_")
                    Tag = Left(Tag, Pos2 - 1)
                End If

                ' get the actual data

                'temp to nullify the wait when looking for undefined tags
                On Error Resume Next
                ' On Error Resume Next lets a failed call leave Value empty instead of raising.
                ' InlineCallByName also catches its own exceptions and returns Nothing.
                Value = ""

                If TagAttribute Is Nothing OrElse Not TagAttribute.Any Then

                    ' Members are read with CallType.Get, whose value is 2. For names ending in
                    ' XML, an error numbered 424 makes the same call run once more.
                    If UCase(Right(Tag, 3)) = "XML" Then
                        ' check to see if the tag ends in "XML" and call it without attributes
                        Value = InlineCallByName(Item, Tag, 2)
                        If Err.Number = 424 Then
                            Err.Clear()
                            Value = InlineCallByName(Item, Tag, 2)
                        End If
                    Else
                        ' just get the value
                        Value = InlineCallByName(Item, Tag, CallType.Get)
                    End If

                Else

                    ' to cover getting values from a procedure with parameters..
                    ReDim ParmSet(TagAttribute.GetUpperBound(0))

                    For Pos2 = LBound(TagAttribute) To UBound(TagAttribute)
                        ' An attribute whose numeric value prints back exactly as written becomes
                        ' a number; others stay text. '1' becomes 1, while '01' and 'abc' are
                        ' passed as strings.
                        If CStr(Val(TagAttribute(Pos2))) = TagAttribute(Pos2) Then
                            ParmSet(Pos2) = Val(TagAttribute(Pos2))
                        Else
                            ParmSet(Pos2) = TagAttribute(Pos2)
                        End If
                    Next

                    ' One to four arguments are supported. With more, no case matches and Value
                    ' stays empty, so NoValueString is used.
                    If UCase(Right(Tag, 3)) = "XML" Then
                        ' check to see if the tag ends in "XML" and call it without attributes
                        Select Case UBound(ParmSet)
                            Case Is = 0
                                Value = InlineCallByName(Item, Tag, 2, ParmSet(0))
                            Case Is = 1
                                Value = InlineCallByName(Item, Tag, 2, ParmSet(0), ParmSet(1))
                            Case Is = 2
                                Value = InlineCallByName(Item, Tag, 2, ParmSet(0), ParmSet(1), ParmSet(2))
                            Case Is = 3
                                Value = InlineCallByName(Item, Tag, 2, ParmSet(0), ParmSet(1), ParmSet(2), ParmSet(3))
                        End Select

                    Else
                        ' just get the value
                        Select Case UBound(ParmSet)
                            Case Is = 0
                                Value = InlineCallByName(Item, Tag, 2, ParmSet(0))
                            Case Is = 1
                                Value = InlineCallByName(Item, Tag, 2, ParmSet(0), ParmSet(1))
                            Case Is = 2
                                Value = InlineCallByName(Item, Tag, 2, ParmSet(0), ParmSet(1), ParmSet(2))
                            Case Is = 3
                                Value = InlineCallByName(Item, Tag, 2, ParmSet(0), ParmSet(1), ParmSet(2), ParmSet(3))
                        End Select

                    End If
                End If

                ' After trapping ends, an empty result becomes NoValueString. Members listed in
                ' ArtistTitleTags lose their chevron text when the station asks for it. The tag is
                ' then replaced by Prefix, the value and the text that followed it.
                On Error GoTo 0

                ' if the tag has returned a blank value then send the second parameter as the return value
                If Value = "" Then Value = NoValueString

                ' then if required strip off artist/title chevrons
                If station.Settings.RemoveArtistTitleChevrons AndAlso ArtistTitleTags.Contains(Tag.ToUpper) Then Value = RemoveTextInChevrons(Value)

                ' plug back into the main file...
                SectionText = Prefix & Value & Temp

            End If

            ' look for the next tag
            Pos1 = InStr(1, SectionText, SectionHeader, 1)

        Loop

        ' return the string...
        Return SectionText

    End Function

#End Region

    ''' <summary>
    ''' Late-bound member call that does not throw. Any exception is logged through
    ''' ___BRDebug.Append2 with the object's type, the member name and the comma-joined arguments,
    ''' or 'none' when there are no arguments. The function then returns Nothing.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Private Shared Function InlineCallByName(ObjectRef As Object, ProcName As String, UseCallType As CallType, ParamArray Args() As Object) As Object
        ' Preset so that the Catch path, which has no Return, yields Nothing.
        InlineCallByName = Nothing

        Try
            Return CallByName(ObjectRef, ProcName, UseCallType, Args)
        Catch ex As Exception
            Dim arg As String = Nothing
            If Args IsNot Nothing Then
                ' String.Join uses each argument's ToString to build the log line.
                arg = String.Join(",", Args)
            End If
            ___BRDebug.Append2(___BRDebug.DebugMode, $"PROP INVOCATION ERROR: {ObjectRef.GetType}.{ProcName}({If(arg, "none")}) : {ex.Message}")

        End Try

    End Function

End Class

End Namespace
