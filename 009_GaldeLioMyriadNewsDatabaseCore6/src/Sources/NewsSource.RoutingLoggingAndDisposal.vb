' Turns incoming stories into routed, cleaned records by giving each one a category, a delete date
' from that category's kill hours and a priority, all from the configured codes. It also strips
' configured sections, joins hard-wrapped lines and optionally rewrites the body as paragraphs in
' the database's story font. The rest of the class builds item paths, writes log entries, passes
' FTP progress on and disposes owned resources. The methods share `Configuration`, `NewsDatabase`,
' `_HtmlHelper` and `CheckForNewStoriesCts`; the last two are set to Nothing by Dispose, so body
' normalisation has to run before disposal.
Imports System.Collections.Concurrent
Imports System.Deployment.Internal.CodeSigning
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net.Http.Headers
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Timers
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Xml.Serialization
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Documents
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadDatabaseCore6.News.TextSources.Messages
Imports GaldeLio.MyriadDatabaseCore6.News.TextSources.Rss
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6.News
Imports GaldeLio.MyriadNewsDatabaseCore6.News.Stories
Imports FluentFTP
Imports HtmlAgilityPack
Imports Newtonsoft.Json
Imports Prism.Mvvm

Namespace Sources
Partial Public Class NewsSource
	Implements IDisposable, IProgress(Of FtpProgress)

	''' <summary>
	''' Assigns the given story to a category based on item attibutes and configured category codes.
	''' </summary>
	''' <remarks>Defaults to the Default Category for the story source (if enabled and set).</remarks>
	Friend Sub DoCategoryRouting(ByRef story As Story, categoryNames As List(Of String))

		' Stays False unless some category code matches; the default category below depends on it.
		Dim storyAssigned As Boolean

		If story Is Nothing Then Return

		Try

			' Codes are tried in configured order, skipping any with no field flags set, and the
			' first match wins.
			For Each catCode In Configuration.CategoryCodes.Where(Function(cc) CInt(cc.FieldsToCheck) > 0)
				Dim matchCheck As Func(Of String, Boolean) = Nothing

				' Each code's match type picks a case-insensitive comparison; an unrecognised type
				' skips that code.
				Select Case catCode.MatchType
					Case TextMatchTypeEnum.Anywhere
						' A null field makes the ?. call give Nothing, which If() turns into
						' False, so null fields never match.
						matchCheck = Function(s) If(s?.Contains(catCode.TextToMatch, StringComparison.InvariantCultureIgnoreCase), False)
					Case TextMatchTypeEnum.Start
						matchCheck = Function(s) If(s?.StartsWith(catCode.TextToMatch, StringComparison.InvariantCultureIgnoreCase), False)
					Case TextMatchTypeEnum.WholeField
						matchCheck = Function(s) If(s?.Equals(catCode.TextToMatch, StringComparison.InvariantCultureIgnoreCase), False)
					Case Else
						Continue For
				End Select

				Dim stringsToSearch As New List(Of String)

				' FieldsToCheck is a bit set, and each set flag adds one field in the order cut,
				' title, body, categories; e.g. Title plus Body searches the title first, then the
				' body.
				If (catCode.FieldsToCheck And CategoryCode.CategoryCodeFieldEnum.Cut) Then stringsToSearch.Add(story.Cut)
				If (catCode.FieldsToCheck And CategoryCode.CategoryCodeFieldEnum.Title) Then stringsToSearch.Add(story.Title)
				If (catCode.FieldsToCheck And CategoryCode.CategoryCodeFieldEnum.Body) Then stringsToSearch.Add(story.Body)
				If (catCode.FieldsToCheck And CategoryCode.CategoryCodeFieldEnum.Category) Then
					' The filtered list replaces the parameter, so later codes reuse the list with
					' blanks and duplicates already removed.
					categoryNames = categoryNames.Where(Function(c) Not String.IsNullOrWhiteSpace(c)).Distinct().ToList()

					If categoryNames.Any Then
						stringsToSearch.AddRange(categoryNames)
					End If
				End If


				For Each tts In stringsToSearch
					If matchCheck(tts) Then
						story.Category = catCode.CategoryNumber

						storyAssigned = True

						' Exit Try leaves both loops at once; the empty Finally lets control reach
						' the default check below.
						Exit Try
					End If
				Next
			Next

		Finally
		End Try

		' No category hooks were found that matches the story.
		If Not storyAssigned AndAlso Configuration.TextConfigurationType <> NewsSourceTextBase.TextSourceTypeEnum.RssFeed AndAlso Configuration.DefaultStoryCategory > 0 Then
			' The default is used only when nothing matched, the source is not an RSS feed and the
			' default is positive.
			story.Category = Configuration.DefaultStoryCategory
		End If

		' This applies whatever set the category: a match, the default or a value the story
		' already had. E.g. created at 10:00 with KillHours 6 gives a delete date of 16:00.
		If story.Category > 0 Then
			Dim storyCategory = NewsDatabase.GetCategoryByReference(story.Category)

			If storyCategory IsNot Nothing AndAlso storyCategory.KillHours > 0 Then
				story.DeleteDateUtc = story.CreatedDateUtc + TimeSpan.FromHours(storyCategory.KillHours)
			End If
		End If
	End Sub

	''' <summary>
	''' Takes PriorityString and uses Config to determine Which Priority to assign to the Story Record
	''' </summary>
	''' <remarks>PriorityString has usually been assigned from a Text Message</remarks>
	Friend Sub DoPriorityRouting(ByRef story As Story, priorityName As String)

		If story Is Nothing Then Return

		If Not String.IsNullOrWhiteSpace(priorityName) Then

			' Blank codes are excluded, so they can neither match nor stop the all-numeric test.
			Dim priorityCodes = Configuration.PriorityCodes.Where(Function(pp) Not String.IsNullOrWhiteSpace(pp.TextToMatch)).ToList()

			' Numeric mode treats codes as thresholds. Codes 1, 5 and 10 with priority "7" are
			' ordered 10, 5, 1, and 7 >= 5 picks code 5. A name below every threshold, or a
			' non-numeric name, falls through to the field search.
			If priorityCodes.All(Function(code) IsNumeric(code.TextToMatch)) Then
				If IsNumeric(priorityName) Then
					Dim priorityNumeric As Integer = Convert.ToInt32(priorityName)
					priorityCodes = priorityCodes.OrderByDescending(Function(code) Val(code.TextToMatch)).ToList()

					Dim priorityCode = priorityCodes.FirstOrDefault(Function(code) priorityNumeric >= CInt(code.TextToMatch))

					If priorityCode IsNot Nothing Then
						story.Priority = priorityCode.PriorityReference

						Return
					End If
				End If
			Else
				' Text mode is an exact, case-sensitive match on the supplied priority name.
				For Each praCode As NewsPriorityCode In priorityCodes
					If priorityName.Equals(praCode.TextToMatch) Then
						story.Priority = praCode.PriorityReference

						Return
					End If
				Next
			End If
		End If

		' Without a match on the name, the story fields are searched in the configured way; in
		' each case the first code in configured order wins.
		Select Case Configuration.PriorityFieldSearchOrder
			' If the default is not positive, control reaches the same test at the end, which then
			' does nothing either.
			Case TextFieldSearchOrderEnum.UseDefault
				If Configuration.DefaultStoryPriority > 0 Then
					story.Priority = Configuration.DefaultStoryPriority

					Return
				End If
			Case TextFieldSearchOrderEnum.CheckTitleStart
				For Each praCode As NewsPriorityCode In Configuration.PriorityCodes.Where(Function(pp) Not String.IsNullOrWhiteSpace(pp.TextToMatch))
					If story.Title.StartsWith(praCode.TextToMatch, StringComparison.InvariantCultureIgnoreCase) Then
						story.Priority = praCode.PriorityReference

						Return
					End If
				Next
			' Each code tries a title prefix, then the whole cut, so code order outranks field: a
			' cut match on the first code beats a title match on the second.
			Case TextFieldSearchOrderEnum.CheckTitleStartCut
				For Each praCode As NewsPriorityCode In Configuration.PriorityCodes.Where(Function(pp) Not String.IsNullOrWhiteSpace(pp.TextToMatch))
					If story.Title.StartsWith(praCode.TextToMatch, StringComparison.InvariantCultureIgnoreCase) Then
						story.Priority = praCode.PriorityReference

						Return
					ElseIf story.Cut.Equals(praCode.TextToMatch, StringComparison.InvariantCultureIgnoreCase) Then
						story.Priority = praCode.PriorityReference

						Return
					End If
				Next
			Case TextFieldSearchOrderEnum.CheckTitle
				For Each praCode As NewsPriorityCode In Configuration.PriorityCodes.Where(Function(pp) Not String.IsNullOrWhiteSpace(pp.TextToMatch))
					If story.Title.Equals(praCode.TextToMatch, StringComparison.InvariantCultureIgnoreCase) Then
						story.Priority = praCode.PriorityReference

						Return
					End If
				Next
			Case TextFieldSearchOrderEnum.CheckTitleCut
				For Each praCode As NewsPriorityCode In Configuration.PriorityCodes.Where(Function(pp) Not String.IsNullOrWhiteSpace(pp.TextToMatch))
					If story.Title.Equals(praCode.TextToMatch, StringComparison.InvariantCultureIgnoreCase) Then
						story.Priority = praCode.PriorityReference

						Return
					ElseIf story.Cut.Equals(praCode.TextToMatch, StringComparison.InvariantCultureIgnoreCase) Then
						story.Priority = praCode.PriorityReference

						Return
					End If
				Next
			Case TextFieldSearchOrderEnum.CheckCut
				For Each praCode As NewsPriorityCode In Configuration.PriorityCodes.Where(Function(pp) Not String.IsNullOrWhiteSpace(pp.TextToMatch))
					If story.Cut.Equals(praCode.TextToMatch, StringComparison.InvariantCultureIgnoreCase) Then
						story.Priority = praCode.PriorityReference

						Return
					End If
				Next
		End Select

		' When nothing matched and no positive default exists, the story keeps the priority it
		' already had.
		If Configuration.DefaultStoryPriority > 0 Then
			story.Priority = Configuration.DefaultStoryPriority
		End If
	End Sub

	Private Function GetFullItemPath(basePath As String, subPath As String, filename As String) As String
		Dim uri = New Uri(basePath)

		If ({"ftp", "sftp", "http", "https"}).Contains(uri.Scheme) Then
			' Both slash checks test the file name, so a file name starting with "/" stops a
			' separator being added before the sub path too.
			If Not basePath.EndsWith("/") AndAlso Not filename.StartsWith("/") Then
				basePath += "/"
			End If

			basePath += subPath

			If Not basePath.EndsWith("/") AndAlso Not filename.StartsWith("/") Then
				basePath += "/"
			End If

			basePath += filename
		Else
			basePath = IO.Path.Combine(basePath, subPath, filename)
		End If

		Return basePath
	End Function

	Private Sub CropAndNormaliseFonts(ByRef story As Story)
		Dim BodyTxt As String
		Dim tmpStr As String = ""
		Dim textBit As String
		Dim startPos1 As Integer
		Dim startPos2 As Integer
		Dim startLineEndPos As Integer
		Dim endOfLastLine As Integer
		Dim cutLine As Boolean
		Const vbl As String = "<br>"
		Const vbp As String = "<p>"
		Const vbpe As String = "</p>"

		Const maxLineLength As Integer = 78

		Const SPACE As String = " "

		If String.IsNullOrWhiteSpace(story?.Body) Then Return

		BodyTxt = story.Body

		' Each configured section with settings is pulled out of the body, wrapped in its prefix
		' and suffix, and every occurrence of that text is removed case-insensitively.
		For Each tif In Configuration.TextConfiguration.RemoveSections
			If Not tif.Field.HasSettings Then Continue For

			textBit = tif.Field.GetField(BodyTxt, "")

			If textBit > "" Then
				textBit = tif.Field.Prefix & textBit & tif.Field.Suffix

				BodyTxt = Replace(BodyTxt, textBit, "", Compare:=CompareMethod.Text)
			End If
		Next

		' Leading spaces and control characters (codes up to 32) are dropped; a body made only of
		' them is left unchanged.
		startPos1 = 0

		Do While startPos1 < BodyTxt.Length
			If Asc(BodyTxt.Substring(startPos1, 1)) >= 32 + 1 Then
				BodyTxt = BodyTxt.Substring(startPos1)

				Exit Do
			End If

			startPos1 += 1
		Loop

		' ***
		' *** Make sure converted text does not have too many characters on one line
		' ***
		'Make sure that we have not forced carriage returns in story when loading from scripts 
		'Remove any carriage returns that are in the middle of a sentence
		AppLog.Add(5, "Removing Any non-printable characters")

		' Line joining runs only on plain text; bodies containing "<html>" or "<font " skip it.
		If InStr(1, BodyTxt, "<html>", CompareMethod.Text) = 0 AndAlso InStr(1, BodyTxt, "<font ", CompareMethod.Text) = 0 Then
			' Trailing spaces and control characters are trimmed; index 0 is never checked, so at
			' least one character remains.
			startPos1 = BodyTxt.Length - 1

			Do While startPos1 > 0
				If Asc(BodyTxt.Substring(startPos1, 1)) >= 33 Then
					BodyTxt = BodyTxt.Substring(0, startPos1 + 1)

					Exit Do
				End If

				startPos1 -= 1
			Loop

			AppLog.Add(5, "Removing Forced Carriage Returns")

			endOfLastLine = 0
			' Line ends are made uniform as CrLf (CrLf to Lf, lone Cr to Lf, then Lf to CrLf), so
			' the checks below need only look for CrLf.
			BodyTxt = Replace(BodyTxt, vbCr & vbLf, vbLf)
			BodyTxt = Replace(BodyTxt, vbCr, vbLf)
			BodyTxt = Replace(BodyTxt, vbLf, vbCrLf)

			startLineEndPos = 0
			' InStr is 1-based and returns the Cr's position, so startPos1 + 2 is the first
			' character after the break.
			startPos1 = InStr(BodyTxt, vbCrLf)

			Do While startPos1
				' Stops when the break has at most one character after it.
				If startPos1 + 3 > Strings.Len(BodyTxt) Then Exit Do

				startLineEndPos += 1

				cutLine = True

				'18.11.16 Paragraph Marks have alrealy been changed to <br> - this causes problems with sections not becoming paragraphs
				If Strings.Mid(BodyTxt, startPos1 + 3, 2) = vbCrLf Then
					AppLog.Add(5, "Removing spaced double Carriage Return - Position " & startPos1)

					tmpStr = Strings.RTrim(Strings.Left(BodyTxt, startPos1 - 1))
					Dim nextStr As String = Strings.LTrim(Strings.Mid(BodyTxt, startPos1 + 2))
					BodyTxt = tmpStr & nextStr

					startPos1 += 2

					cutLine = False
				ElseIf Strings.Mid(BodyTxt, startPos1 + 2, 2) = vbCrLf Then
					startPos1 += 2

					cutLine = False
				Else
					textBit = ParseLine(BodyTxt, startPos1 + 2, " ", 0, True, True)

					' The break is kept when nothing follows or when the line plus the next piece
					' stays under 78 characters. E.g. last break at 10, this one at 50, a
					' 12-character piece: 40 + 12 = 52 < 78, so it stays.
					If textBit = "" Or ((startPos1 - endOfLastLine) + Strings.Len(textBit) < maxLineLength) Then
						startPos1 += 2

						cutLine = False
					Else
						' Scanning back over spaces, a full stop before the break keeps it as a
						' sentence end; any other character leaves cutLine True.
						For startPos2 = startPos1 - 1 To 1 Step -1
							If Strings.Mid(BodyTxt, startPos2, 1) = "." Then
								cutLine = False
								startPos1 += Strings.Len(vbCrLf)

								Exit For
							ElseIf Strings.Mid(BodyTxt, startPos2, 1) <> " " Then
								Exit For
							End If
						Next startPos2
					End If
				End If


				' A forced wrap is joined into one line, with a single space replacing the break
				' and the spaces around it.
				If cutLine Then
					AppLog.Add(5, "Removing Forced Carriage Returns - Position " & startPos1)

					tmpStr = Strings.RTrim(Strings.Left(BodyTxt, startPos1 - 1))
					Dim nextStr As String = Strings.LTrim(Strings.Mid(BodyTxt, startPos1 + 2))
					BodyTxt = tmpStr & SPACE & nextStr

				End If

				' The break position becomes the start of the next line for the length test, and
				' the next search begins from here.
				endOfLastLine = startPos1
				startPos1 = InStr(startPos1, BodyTxt, vbCrLf)
			Loop
		End If

		If Configuration.ForceNormalFont Then
			AppLog.Add(5, "Changing Font")

			' Only bodies without html, body, font or p tags are rebuilt. "A" CrLf CrLf "B"
			' becomes "A<br><br>B", then "A<br>B", then "<p>A</p><p>B</p>"; a single break also
			' becomes a new paragraph.
			If Not BodyTxt.Split("<"c).Any(Function(s) s.StartsWith("html>", StringComparison.InvariantCultureIgnoreCase) OrElse s.StartsWith("body", StringComparison.InvariantCultureIgnoreCase) OrElse _
												s.StartsWith("font ", StringComparison.InvariantCultureIgnoreCase) OrElse s.StartsWith("p ", StringComparison.InvariantCultureIgnoreCase) OrElse
												s.StartsWith("p>", StringComparison.InvariantCultureIgnoreCase)) Then
				'If there is much HTML then don't add any p tags because this will screw up the HTML
				BodyTxt = BodyTxt.Replace(Chr(13) & Chr(10), Chr(13)) ''Replace any 'CrLf with Cr (On windows code HTML line only uses 'CrLf' its not shown to user so doesn't matter what is there)
				BodyTxt = BodyTxt.Replace(Chr(13), Chr(10)) ''Replace any Cr with Lf
				BodyTxt = BodyTxt.Replace(Chr(10), vbl) ''Replace any Lf with Break
				BodyTxt = Replace(BodyTxt, vbl & vbl, vbl, Compare:=CompareMethod.Text) ''If there are 2 '/b in a row change to 1 (on windows coded story there should never be two '/b in a row - indicates intended new paragraph)
				BodyTxt = Replace(BodyTxt, vbl, vbpe & vbp, Compare:=CompareMethod.Text)
				BodyTxt = vbp & BodyTxt & vbpe
			End If

			' The font is applied only when database settings name one, and the white colour
			' argument and the cancellation token come from this instance.
			Dim bodyFont = NewsDatabase?.DatabaseSettings?.StoryBodyFont

			If Not String.IsNullOrWhiteSpace(bodyFont?.Name) Then
				BodyTxt = _HtmlHelper.NormaliseFont(BodyTxt, bodyFont.Name, bodyFont.IsBold, bodyFont.Size, bodyFont.IsItalic, Color.White, Color.FromArgb(bodyFont.Color.A, bodyFont.Color.R, bodyFont.Color.G, bodyFont.Color.B), True, CheckForNewStoriesCts.Token)
			End If
		End If

		' The body is written back even if no step changed it.
		story.Body = BodyTxt
	End Sub

	''' <summary>
	''' Gives a snapshot of four configuration values as strings for metrics.
	''' </summary>
	Private Function GetMetricsProperties() As Dictionary(Of String, String)
		Dim config = Configuration

		Return New Dictionary(Of String, String) From {
			{"AutoAssignAudio", config.AutoAssignAudio.ToString},
			{"TextConfigurationType", config.TextConfigurationType.ToString},
			{"AudioConfigurationType", config.AudioConfigurationType.ToString},
			{"ForceNormalFont", config.ForceNormalFont.ToString}
		}
	End Function


	''' <summary>
	''' Raised once for each entry AddToLog records, after the entry is stored.
	''' </summary>
	Public Event LogItemAdded As Action(Of NewsSource, AppLogItemStruct)
	''' <summary>
	''' Prefixes the message with the source name, then writes it to the console, adds it to Logging
	''' and raises LogItemAdded, with handlers running on the caller's thread.
	''' </summary>
	Friend Sub AddToLog(message As String)
		DebugPrint("NewsSource", Name, "AddToLog ", "'" & message & "'")

		message = $"{Name}: {message}"

		Console.WriteLine(message)

		Dim item As New AppLogItemStruct(AppLogItemStruct.SourceTypeEnum.News, Name, message)

		Logging.Add(item)

		RaiseEvent LogItemAdded(Me, item)
	End Sub

	''' <summary>
	''' FTP transfers report through this, so the current action's progress follows the transfer
	''' percentage.
	''' </summary>
	Public Sub Report(value As FtpProgress) Implements IProgress(Of FtpProgress).Report
		Progress.CurrentActionProgress = value.Progress
	End Sub

	''' <summary>
	''' Owned objects are disposed and set to Nothing, and disposedValue makes later calls do
	''' nothing. The flag is set even when disposing is False, although managed objects are released
	''' only when it is True.
	''' </summary>
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not disposedValue Then
			If disposing Then
				_CanStopEvent?.Dispose()
				_CanStopEvent = Nothing
				_HtmlHelper?.Dispose()
				_HtmlHelper = Nothing
				CheckForNewStoriesCts?.Dispose()
				CheckForNewStoriesCts = Nothing
				_PeriodicTimer?.Dispose()
				_PeriodicTimer = Nothing
			End If
		End If

		disposedValue = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
	End Sub
End Class
End Namespace
