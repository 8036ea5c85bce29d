' Provides shared helpers for a news application, centred on settings stored as rows of a
' DatabaseSettings table, keyed by Item, with separate StringValue and NumericValue columns. The
' typed read helpers look values up in a DataTable already loaded from that table. The write
' helpers delete a row when its value equals the default, and otherwise update the row or insert
' it. ReadDatabaseSettingsAsync and WriteDatabaseSettingsAsync map each NewsDatabaseSettings field
' to a key with the same default in both directions, and load or save the category lists
' concurrently. The remaining members cover a font dialog, image scaling, MIME mapping, HTML
' decoding of stories and the lifetime of one shared HtmlHelper.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports GaldeLio.MyriadDatabaseCore6
Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports System.Net.Mail

''' <summary>
''' All members are Shared, and the only mutable state is the HtmlHelper property, so every caller
''' in the process sees the same instance.
''' </summary>
Public Class NewsDbCoreShared

	Public Const NEWS_EDIT5_APPCENTER_APPID As String = "YOUR_APPCENTER_APP_ID"
	Public Const NEWS_EDIT5_APPINSIGHTS_ID As String = "YOUR_APPINSIGHTS_ID"


	''' <summary>
	''' Set by InitHtmlHelper and disposed by DisposeHtmlHelper; it is Nothing until InitHtmlHelper
	''' runs.
	''' </summary>
	Public Shared Property HtmlHelper As HtmlHelper

	''' <summary>
	''' Creates a new HtmlHelper and initialises it, replacing whatever the property held; call this
	''' before any code reads HtmlHelper.
	''' </summary>
	Public Shared Sub InitHtmlHelper()
		HtmlHelper = New HtmlHelper()
		HtmlHelper.InitialiseViaDispatcher()
	End Sub

	''' <summary>
	''' Disposes the shared helper but leaves the reference in the property, so InitHtmlHelper must
	''' run again before further use.
	''' </summary>
	Public Shared Sub DisposeHtmlHelper()
		If HtmlHelper IsNot Nothing Then
			HtmlHelper.Dispose()
		End If
	End Sub

	''' <summary>
	''' A Nothing config leaves debugging as it was; otherwise debug output is set up and an Info
	''' line names the running assembly.
	''' </summary>
	Public Shared Sub SetDebugMode(config As DebugConfig)
		If config IsNot Nothing Then
			___BRDebug.InitDebug(config, True)
			___BRDebug.Append($"{Reflection.Assembly.GetExecutingAssembly().GetName().Name} Shared Debug Initialised", DebugMode.Info)
		End If
	End Sub

	''' <summary>
	''' Appends News\CMSApp to the profile's local files directory; for example, a directory of
	''' C:\Data gives C:\Data\News\CMSApp.
	''' </summary>
	Public Shared Function GetLocalNewsCMSAppPath(profileName As String) As String
		Return Path.Combine(
		   MyriadMediaEngineCore6.MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName),
			"News",
		   "CMSApp"
		   )
	End Function

	''' <summary>
	''' Shows a Windows Forms font dialog seeded from existing and copies the choice back only when
	''' the user presses OK. A Nothing argument is replaced by a new HtmlFont, so the caller
	''' receives that instance even on Cancel. Returns True only for OK.
	''' </summary>
	Public Shared Function EditFont(ByRef existing As News.HtmlFont) As Boolean
		Dim f As Drawing.Font
		Dim faceStyle As Drawing.FontStyle = Drawing.FontStyle.Regular
		If existing Is Nothing Then
			existing = New News.HtmlFont
		End If
		' Bold, italic and underline flags are OR-ed into one FontStyle; for example, bold plus
		' italic gives Bold Or Italic on top of Regular.
		Try
			If existing.IsBold Then
				faceStyle = faceStyle Or Drawing.FontStyle.Bold
			End If
			If existing.IsItalic Then
				faceStyle = faceStyle Or Drawing.FontStyle.Italic
			End If
			If existing.IsUnderline Then
				faceStyle = faceStyle Or Drawing.FontStyle.Underline
			End If
			f = New Drawing.Font(existing.Name, existing.Size, faceStyle)
		Catch ex As Exception
			f = New Drawing.Font("Tahoma", 12)
		End Try
		Dim r As Boolean
		Dim fd As Windows.Forms.FontDialog
		' The wait cursor lasts only while the dialog is created and shown, and it ends when the
		' Using block closes.
		Using New Common6.WaitCursor
			fd = New Windows.Forms.FontDialog
			fd.Font = f
			' The WPF colour is turned into an ARGB integer so the Windows Forms dialog can show
			' it.
			fd.Color = Drawing.Color.FromArgb(HelperWpf.ToArgb(existing.Color))
			r = fd.ShowDialog = Windows.Forms.DialogResult.OK
		End Using
		If r Then
			With existing
				.IsBold = fd.Font.Bold
				.IsItalic = fd.Font.Italic
				.IsUnderline = fd.Font.Underline
				.Name = fd.Font.Name
				' Converts back from a Drawing colour to a WPF colour channel by channel, keeping
				' alpha.
				.Color = Windows.Media.Color.FromArgb(fd.Color.A, fd.Color.R, fd.Color.G, fd.Color.B)
				' SizeInPoints is stored, so the size stays in points whatever unit the dialog's
				' font uses.
				.Size = fd.Font.SizeInPoints
			End With
		End If
		Return r
	End Function

	''' <summary>
	''' Maps a few audio and image MIME types to file extensions after lower-casing and trimming, so
	''' " Audio/MPEG " gives ".mp3". Any other type gives an empty string, which callers must treat
	''' as unknown.
	''' </summary>
	Public Shared Function ExtensionFromMimeType(mime As String) As String
		Dim m As String = mime.ToLower.Trim
		Select Case m
			Case "audio/mpeg"
				Return ".mp3"
			Case "audio/ogg"
				Return ".ogg"
			' Both spellings of Opus map to ".opus", while plain "audio/ogg" keeps ".ogg".
			Case "audio/ogg; codecs=opus", "audio/opus"
				Return ".opus"
			Case "image/png"
				Return ".png"
			Case "image/jpeg", "image/jpg" '' <--- Because mime.ToLower
				Return ".jpg"
			Case "image/gif"
				Return ".gif"
			Case Else
				Return ""
		End Select
	End Function

	''' <summary>
	''' Only the extension of filename matters here; an extension the framework's table does not
	''' know gives "application/octet-stream".
	''' </summary>
	Public Shared Function MimeTypeFromExtension(filename As String) As String
		Return System.Web.MimeMapping.GetMimeMapping(filename)
	End Function

	''' <summary>
	''' Returns a new 24-bit RGB bitmap scaled by scale with high-quality bicubic drawing, or
	''' Nothing on any failure. The result has no alpha channel, and the caller owns and must
	''' dispose it.
	''' </summary>
	Public Shared Function ScaleImage(ByVal img As Drawing.Image, ByVal scale As Double) As Drawing.Image

		Dim mthd As DebugMode = DebugMode.Info
		___BRDebug.EnterMethod2(mthd)
		Dim r As Drawing.Bitmap = Nothing
		Try
			' Sizes are floored, so scale 0.5 on a 1001x600 image gives 500x300. A scale that
			' floors a side to 0 makes the Bitmap constructor throw, which ends in the Catch and a
			' Nothing result.
			Dim scaledWidth As Integer = CInt(Math.Floor(img.Width * scale))
			Dim scaledHeight As Integer = CInt(Math.Floor(img.Height * scale))
			r = New Drawing.Bitmap(scaledWidth, scaledHeight, Drawing.Imaging.PixelFormat.Format24bppRgb)
			' Copying the source DPI keeps the physical size per pixel the same as the source.
			r.SetResolution(img.HorizontalResolution, img.VerticalResolution)
			Using g As Drawing.Graphics = Drawing.Graphics.FromImage(r)
				g.InterpolationMode = Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
				g.SmoothingMode = Drawing.Drawing2D.SmoothingMode.AntiAlias
				' The whole source rectangle is drawn into the whole target rectangle, so the
				' aspect ratio is kept only because both sides use the same scale.
				g.DrawImage(img, New Drawing.Rectangle(0, 0, scaledWidth, scaledHeight), New Drawing.Rectangle(0, 0, img.Width, img.Height), Drawing.GraphicsUnit.Pixel)
			End Using
			Return r
		Catch ex As Exception
			' A bitmap created before the failure is disposed here so it does not leak, and
			' control falls through to Return Nothing.
			If r IsNot Nothing Then
				r.Dispose()
				r = Nothing
			End If
			___BRDebug.AppendException2(ex)
		Finally
			' Runs on both the success and failure paths, so every EnterMethod2 is matched by an
			' ExitMethod2.
			___BRDebug.ExitMethod2(mthd)
		End Try
		Return Nothing
	End Function

	''' <summary>
	''' Decodes HTML entities in the text fields of a story in place and trims each one. Comparing
	''' with "" skips fields that are empty or Nothing, because VB treats Nothing as "" in string
	''' comparison.
	''' </summary>
	Public Shared Sub HtmlDecodeStory(ByRef theStory As News.Stories.Story)
		If theStory.Author > "" Then theStory.Author = WebUtility.HtmlDecode(theStory.Author).Trim
		If theStory.ApprovedBy > "" Then theStory.ApprovedBy = WebUtility.HtmlDecode(theStory.ApprovedBy).Trim
		If theStory.Body > "" Then theStory.Body = WebUtility.HtmlDecode(theStory.Body).Trim
		If theStory.BodyShort > "" Then theStory.BodyShort = WebUtility.HtmlDecode(theStory.BodyShort).Trim
		If theStory.Notes > "" Then theStory.Notes = WebUtility.HtmlDecode(theStory.Notes).Trim
		If theStory.Title > "" Then theStory.Title = WebUtility.HtmlDecode(theStory.Title).Trim
		' HTML entities are decoded before URL escapes. For example, "a%20b&amp;c" becomes "a
		' b&c". The link is not trimmed.
		If theStory.HyperLink > "" Then theStory.HyperLink = WebUtility.UrlDecode(WebUtility.HtmlDecode(theStory.HyperLink))
	End Sub

	''' <summary>
	''' Booleans are stored as numbers: CInt(True) is -1 and CInt(False) is 0. On the way back any
	''' non-zero value becomes True, so a default of True round-trips as -1 and back to True.
	''' </summary>
	Public Shared Function ReadBooleanSettingFromDataTable(dataTable As DataTable, itemName As String, defaultValue As Boolean) As Boolean
		Return CType(ReadNumericSettingFromDataTable(dataTable, itemName, CInt(defaultValue)), Boolean)
	End Function

	''' <summary>
	''' TimeSpans are stored as total seconds, so a default of 90 seconds is looked up with a
	''' default of 90.0 and rebuilt with FromSeconds.
	''' </summary>
	Public Shared Function ReadTimeSpanSettingFromDataTable(dataTable As DataTable, itemName As String, defaultValue As TimeSpan) As TimeSpan
		Return TimeSpan.FromSeconds(ReadNumericSettingFromDataTable(dataTable, itemName, defaultValue.TotalSeconds))
	End Function

	''' <summary>
	''' Numeric settings come from the NumericValue column of the row whose item matches itemName,
	''' with defaultValue used as the fallback.
	''' </summary>
	Public Shared Function ReadNumericSettingFromDataTable(dataTable As DataTable, itemName As String, defaultValue As Double) As Double
		Return DatabaseMethods.ReadNumericSettingFromDataTable(dataTable, itemName, defaultValue, "NumericValue")
	End Function

	''' <summary>
	''' String settings come from the StringValue column, so a row written by the numeric writer,
	''' which nulls that column, reads through here with the string fallback.
	''' </summary>
	Public Shared Function ReadStringSettingFromDataTable(dataTable As DataTable, itemName As String, defaultValue As String) As String
		Return DatabaseMethods.ReadSettingFromDataTable(dataTable, itemName, defaultValue, "StringValue")
	End Function

	''' <summary>
	''' Generic form for value types held in the StringValue column; the conversion to T is done by
	''' DatabaseMethods.
	''' </summary>
	Public Shared Function ReadStringSettingFromDataTable(Of T As Structure)(dataTable As DataTable, itemName As String, defaultValue As T) As T
		Return DatabaseMethods.ReadSettingFromDataTable(Of T)(dataTable, itemName, defaultValue, "StringValue")
	End Function

	''' <summary>
	''' Stores True as -1 and False as 0, matching the read side; a value equal to its default
	''' deletes the row.
	''' </summary>
	Private Shared Function WriteBooleanSettingToDatabase(cn As SqlConnection, itemName As String, itemValue As Boolean, defaultValue As Boolean, silentMode As Boolean) As Boolean
		Return WriteNumericSettingToDatabase(cn, itemName, CInt(itemValue), CInt(defaultValue), silentMode)
	End Function

	''' <summary>
	''' Stores total seconds, so TimeSpan.FromMinutes(2) is written as 120.
	''' </summary>
	Private Shared Function WriteTimeSpanSettingToDatabase(cn As SqlConnection, itemName As String, itemValue As TimeSpan, defaultValue As TimeSpan, silentMode As Boolean) As Boolean
		Return WriteNumericSettingToDatabase(cn, itemName, itemValue.TotalSeconds, defaultValue.TotalSeconds, silentMode)
	End Function

	''' <summary>
	''' Saves a numeric setting and returns False on a missing connection, an empty name or any SQL
	''' failure. Failures are passed to ReportError, which silentMode controls. cn must already be
	''' open, because a closed connection throws inside the Try blocks and is reported as a failure.
	''' </summary>
	Public Shared Function WriteNumericSettingToDatabase(cn As SqlConnection, itemName As String, itemValue As Double, defaultValue As Double, silentMode As Boolean) As Boolean
		Dim mthd As DebugMode = DebugMode.Info
		___BRDebug.EnterMethod2(mthd, $"itemName:'{itemName}',itemValue:'{itemValue}',default:'{defaultValue}'")
		If cn Is Nothing Then
			___BRDebug.ExitMethod2(mthd, "No Connection Specified")
			Return False
		End If
		If itemName = "" Then
			___BRDebug.ExitMethod2(mthd, "No ItemName Specified")
			Return False
		End If

		' A value equal to its default is never stored: the row is deleted so readers fall back to
		' their own default. The defaults passed here must therefore match the ones used when
		' reading. The comparison is exact, so 200.0 against 200 deletes the row.
		If itemValue.Equals(defaultValue) Then
			'' Just Delete Value and use default
			Dim template As String = "DELETE FROM [DatabaseSettings] WHERE [Item]=@settingName"
			Using sqlCmd As New SqlCommand(template, cn)
				sqlCmd.Parameters.Add("@settingName", Data.SqlDbType.NVarChar).Value = itemName
				Try
					sqlCmd.ExecuteNonQuery()
					___BRDebug.ExitMethod2(mthd)
					Return True
				Catch ex As Exception
					___BRDebug.ReportError(String.Format(My.Resources.NewsResources.RemovingDefaultValueForDBSettingErrorText, itemName), ex, silentMode)
					___BRDebug.ExitMethod2(mthd, "failed")
					Return False
				End Try
			End Using
		End If

		' Clears StringValue at the same time, so a key that once held a string keeps only the
		' number.
		Dim updateTemplate As String = "UPDATE [DatabaseSettings] SET [StringValue]=@StringValue,[NumericValue]=@NumericValue WHERE [Item]=@settingName"
		Using sqlCmd As New SqlCommand(updateTemplate, cn)
			sqlCmd.Parameters.Add("@StringValue", Data.SqlDbType.NVarChar).Value = DBNull.Value
			sqlCmd.Parameters.Add("@NumericValue", Data.SqlDbType.Float).Value = itemValue
			sqlCmd.Parameters.Add("@settingName", Data.SqlDbType.NVarChar).Value = itemName
			Try
				' No row was updated, meaning the key did not exist yet, so it is inserted. Only
				' Item and NumericValue are given, and the other columns take their table
				' defaults.
				If sqlCmd.ExecuteNonQuery = 0 Then
					Dim insertTemplate As String = "INSERT INTO [DatabaseSettings] ([Item],[NumericValue]) VALUES (@settingName,@NumericValue)"
					Using cmd As New SqlCommand(insertTemplate, cn)
						cmd.Parameters.Add("@settingName", Data.SqlDbType.NVarChar).Value = itemName
						cmd.Parameters.Add("@NumericValue", Data.SqlDbType.Float).Value = itemValue
						Try
							cmd.ExecuteNonQuery()
						Catch ex As Exception
							___BRDebug.ReportError(String.Format(My.Resources.NewsResources.InsertingNewValueForDatabaseSettingErrorText, itemName), ex, silentMode)
							___BRDebug.ExitMethod2(mthd, "failed")
							Return False
						End Try
					End Using
				End If
			Catch ex As Exception
				___BRDebug.ReportError(String.Format(My.Resources.NewsResources.UpdatingValueForDatabaseSettingValueErrorText, itemName), ex, silentMode)
				___BRDebug.ExitMethod2(mthd, "failed")
				Return False
			End Try
		End Using
		___BRDebug.ExitMethod2(mthd)
		Return True
	End Function

	''' <summary>
	''' Enums are stored by name in StringValue; for example, TwitterPostFieldEnum.Default is
	''' written as "Default", and ReadDatabaseSettingsAsync reads it back with
	''' DatabaseMethods.ReadSettingFromDataTable.
	''' </summary>
	Private Shared Function WriteEnumSettingToDatabase(Of t)(cn As SqlConnection, itemName As String, itemValue As t, defaultValue As t, silentMode As Boolean) As Boolean
		Return WriteStringSettingToDatabase(cn, itemName, itemValue.ToString, defaultValue.ToString, silentMode)
	End Function

	''' <summary>
	''' The string counterpart of WriteNumericSettingToDatabase, with the same order: delete on
	''' default, otherwise update, then insert when no row matched. It writes StringValue and nulls
	''' NumericValue.
	''' </summary>
	Public Shared Function WriteStringSettingToDatabase(cn As SqlConnection, itemName As String, itemValue As String, defaultValue As String, silentMode As Boolean) As Boolean
		Dim mthd As DebugMode = DebugMode.Info
		' Keys ending in "Token" or "Secret", such as Twitter.AccessToken and
		' Twitter.AccessTokenSecret, are logged as "***". The match is case-sensitive, and the
		' default value is still logged as given.
		Dim loggedValue As String = If(itemName IsNot Nothing AndAlso (itemName.EndsWith("Token") OrElse itemName.EndsWith("Secret")), "***", itemValue)
		___BRDebug.EnterMethod2(mthd, $"itemName:'{itemName}',itemValue:'{loggedValue}',default:'{defaultValue}'")
		If cn Is Nothing Then
			___BRDebug.ExitMethod2(mthd, "No Connection Specified")
			Return False
		End If
		If itemName = "" Then
			___BRDebug.ExitMethod2(mthd, "No ItemName Specified")
			Return False
		End If

		' As in the numeric writer, a value equal to the default removes the row; an empty
		' highlight list written with default "" therefore deletes Stories.HighlightWords.
		If itemValue.Equals(defaultValue) Then
			'' Just Delete Value and use default
			Dim template As String = "DELETE FROM [DatabaseSettings] WHERE [Item]=@settingName"
			Using sqlCmd As New SqlCommand(template, cn)
				sqlCmd.Parameters.Add("@settingName", Data.SqlDbType.NVarChar).Value = itemName
				Try
					sqlCmd.ExecuteNonQuery()
					___BRDebug.ExitMethod2(mthd)
					Return True
				Catch ex As Exception
					___BRDebug.ReportError(String.Format(My.Resources.NewsResources.RemovingDefaultValueForDBSettingErrorText, itemName), ex, silentMode)
					___BRDebug.ExitMethod2(mthd, "failed")
					Return False
				End Try
			End Using
		End If
		Dim updateTemplate As String = "UPDATE [DatabaseSettings] SET [StringValue]=@value,[NumericValue]=@NumericValue WHERE [Item]=@settingName"
		Using sqlCmd As New SqlCommand(updateTemplate, cn)
			sqlCmd.Parameters.Add("@value", Data.SqlDbType.NVarChar).Value = itemValue
			sqlCmd.Parameters.Add("@settingName", Data.SqlDbType.NVarChar).Value = itemName
			sqlCmd.Parameters.Add("@NumericValue", Data.SqlDbType.Float).Value = DBNull.Value
			Try
				' Insert only when the update matched no row, so each key keeps a single row as
				' long as inserts go through here.
				If sqlCmd.ExecuteNonQuery = 0 Then
					Dim insertTemplate As String = "INSERT INTO [DatabaseSettings] ([Item],[StringValue]) VALUES (@settingName,@value)"
					Using cmd As New SqlCommand(insertTemplate, cn)
						cmd.Parameters.Add("@value", Data.SqlDbType.NVarChar).Value = itemValue.ToString
						cmd.Parameters.Add("@settingName", Data.SqlDbType.NVarChar).Value = itemName
						Try
							cmd.ExecuteNonQuery()
						Catch ex As Exception
							___BRDebug.ReportError(String.Format(My.Resources.NewsResources.InsertingNewValueForDatabaseSettingErrorText, itemName), ex, silentMode)
							___BRDebug.ExitMethod2(mthd, "failed")
							Return False
						End Try
					End Using
				End If
			Catch ex As Exception
				___BRDebug.ReportError(String.Format(My.Resources.NewsResources.UpdatingValueForDatabaseSettingValueErrorText, itemName), ex, silentMode)
				___BRDebug.ExitMethod2(mthd, "failed")
				Return False
			End Try
		End Using
		___BRDebug.ExitMethod2(mthd)
		Return True
	End Function

	''' <summary>
	''' Loads the whole DatabaseSettings table into one DataTable and fills a new
	''' NewsDatabaseSettings from it, with each missing key taking the default given here. It then
	''' loads the category and destination lists from the database. A Nothing database returns a
	''' failed result with a message rather than throwing.
	''' </summary>
	Public Shared Async Function ReadDatabaseSettingsAsync(database As Database.NewsDatabase) As Task(Of ObjectResult(Of News.Database.NewsDatabaseSettings))
		If database Is Nothing Then
			Return New ObjectResult(Of News.Database.NewsDatabaseSettings) With {.FailMessage = My.Resources.NewsResources.NoNewsDatabaseSpecified}
		End If
		Dim sett As New News.Database.NewsDatabaseSettings
		Using cn As SqlConnection = Await database.SharedSettings.FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(database.DatabaseName)
			Using sqlcmd As New SqlCommand("SELECT * FROM [DatabaseSettings]", cn)
				Using dt As New Data.DataTable
					' All rows are read once, so each setting below is an in-memory lookup and not
					' a separate query.
					dt.Load(Await sqlcmd.ExecuteReaderRetryAsync())
					'' Audio
					sett.AudioCaptureRangeStart = CInt(ReadNumericSettingFromDataTable(dt, "Audio.AudioCaptureRangeStart", 0))
					sett.AudioCaptureRangeEnd = CInt(ReadNumericSettingFromDataTable(dt, "Audio.AudioCaptureRangeEnd", 0))
					sett.AlwaysCreatePeakFiles = ReadBooleanSettingFromDataTable(dt, "Audio.AlwaysCreatePeakFiles", False)
					' The defaults 9900 and 9999 match the ones WriteDatabaseSettingsAsync uses,
					' so the default range is never stored as a row.
					sett.ArchiveAudioRangeStart = CInt(ReadNumericSettingFromDataTable(dt, "Audio.ArchiveAudioRangeStart", 9900))
					sett.ArchiveAudioRangeEnd = CInt(ReadNumericSettingFromDataTable(dt, "Audio.ArchiveAudioRangeEnd", 9999))
					sett.DeleteStoryAudio = ReadBooleanSettingFromDataTable(dt, "Audio.DeleteStoryAudio", True)
					sett.UpdateAudioWithStoryDetails = ReadBooleanSettingFromDataTable(dt, "Audio.UpdateAudioWithStoryDetails", False)
					sett.UpdateStoriesWithAudioChanges = ReadBooleanSettingFromDataTable(dt, "Audio.UpdateStoriesWithAudioChanges", True)
					sett.WarnForAudioInCaptureRange = ReadBooleanSettingFromDataTable(dt, "Audio.WarnForAudioInCaptureRange", True)
					sett.UseHighRateAudio = ReadBooleanSettingFromDataTable(dt, "Audio.UseHighRate", False)
					'' Stories
					sett.AllowImages = ReadBooleanSettingFromDataTable(dt, "Stories.AllowImages", True)
					sett.ReadWordsPerMinute = CInt(ReadNumericSettingFromDataTable(dt, "Stories.ReadWordsPerMinute", 200))

					' The colour may be stored as an ARGB integer, which is what
					' WriteDatabaseSettingsAsync writes, or as a colour string such as the default
					' from Colors.White.ToString, "#FFFFFFFF". Integer parsing is tried first; for
					' example, "-1" is opaque white. Anything else goes to ColorConverter, which
					' throws on a string it cannot read, and that exception leaves this method.
					Dim sImageBackColour As String = ReadStringSettingFromDataTable(dt, "Stories.ImageBackColor", Windows.Media.Colors.White.ToString)
					Dim imageBackArgb As Integer
					If Integer.TryParse(sImageBackColour, imageBackArgb) Then
						sett.ImageBackColour = imageBackArgb
					Else
						sett.ImageBackColour = HelperWpf.ToArgb(CType(Windows.Media.ColorConverter.ConvertFromString(sImageBackColour), Windows.Media.Color))
					End If
					sett.MaxImages = CInt(ReadNumericSettingFromDataTable(dt, "Stories.MaxImages", 3))
					sett.MaxImageWidth = CInt(ReadNumericSettingFromDataTable(dt, "Stories.MaxImageWidth", 800))
					sett.MaxImageHeight = CInt(ReadNumericSettingFromDataTable(dt, "Stories.MaxImageHeight", 600))
					sett.RestrictImageSize = ReadBooleanSettingFromDataTable(dt, "Stories.RestrictImageSize", False)
					' Reads the same -1/0 encoding as the boolean helper, but by testing for
					' non-zero directly.
					sett.RestrictMaxImages = ReadNumericSettingFromDataTable(dt, "Stories.RestrictMaxImages", 0) <> 0

					' The list is stored joined with "|", and blank entries and exact duplicates
					' are dropped but not trimmed. For example, "news| |sport|news" gives "news"
					' and "sport".
					Dim highlights = Split(ReadStringSettingFromDataTable(dt, "Stories.HighlightWords", ""), "|").Where(Function(w) w.Trim.Length > 0).Distinct.ToList
					If highlights.Any Then
						sett.HighlightWords = highlights
					Else
						' With no words stored, the list already on the new settings object is
						' emptied rather than replaced.
						sett.HighlightWords.Clear()
					End If
					'' Facebook Stuff
					sett.FacebookEnabled = ReadBooleanSettingFromDataTable(dt, "Facebook.Enabled", False)
					'' Twitter
					sett.TwitterEnabled = ReadBooleanSettingFromDataTable(dt, "Twitter.Enabled", False)
					sett.TwitterPostField = DatabaseMethods.ReadSettingFromDataTable(dt, "Twitter.PostField", News.Database.NewsDatabaseSettings.TwitterPostFieldEnum.Default)
					sett.TwitterPrefix = ReadStringSettingFromDataTable(dt, "Twitter.Prefix", "")
					sett.TwitterSuffix = ReadStringSettingFromDataTable(dt, "Twitter.Suffix", "")
					sett.TwitterUsername = ReadStringSettingFromDataTable(dt, "Twitter.Username", "")
					sett.TwitterAccessToken = ReadStringSettingFromDataTable(dt, "Twitter.AccessToken", "")
					sett.TwitterAccessTokenSecret = ReadStringSettingFromDataTable(dt, "Twitter.AccessTokenSecret", "")
					sett.UseTwitterAppAuth = ReadBooleanSettingFromDataTable(dt, "Twitter.UseAppAuth", True)

					Dim s As String
					s = ReadStringSettingFromDataTable(dt, "Stories.StoryBodyFont", "")
					' An empty value leaves the body font at whatever the new settings object
					' starts with; otherwise it is rebuilt from the stored JSON.
					If s > "" Then
						sett.StoryBodyFont = News.HtmlFont.FromJson(s)
					End If

					s = ReadStringSettingFromDataTable(dt, "Stories.StoryHighlightFont", "")
					If s > "" Then
						sett.StoryHighlightFont = News.HtmlFont.FromJson(s)
					Else
						' With no stored highlight font, a Tahoma font in red, built with the
						' constructor's third argument set to True, is used.
						sett.StoryHighlightFont = New News.HtmlFont("Tahoma", Windows.Media.Colors.Red, True)
					End If
					'' User Story List Filters
					sett.StoriesShowUsed = ReadBooleanSettingFromDataTable(dt, "Stories.ShowUsed", False)
					sett.WarnTitleNotWebTitleChanged = ReadBooleanSettingFromDataTable(dt, "Stories.WarnTitleNotWebTitleChanged", True)
					sett.WarnBodyNotWebBodyChanged = ReadBooleanSettingFromDataTable(dt, "Stories.WarnBodyNotWebBodyChanged", True)
					sett.WarnNoBody = ReadBooleanSettingFromDataTable(dt, "Stories.WarnNoBody", True)
					sett.WarnNoAudioOutCue = ReadBooleanSettingFromDataTable(dt, "Stories.WarnNoAudioOutCue", True)
					sett.WarnNoWebTitle = ReadBooleanSettingFromDataTable(dt, "Stories.WarnNoWebTitle", False)
					sett.WarnNoWebSubTitle = ReadBooleanSettingFromDataTable(dt, "Stories.WarnNoWebSubTitle", False)
					sett.WarnNoWebBody = ReadBooleanSettingFromDataTable(dt, "Stories.WarnNoWebBody", False)
					sett.WarnNoWebShortBody = ReadBooleanSettingFromDataTable(dt, "Stories.WarnNoWebShortBody", False)

					'' Available HTML Templates
					sett.HtmlTemplateFiles = database.ReadHtmlTemplateFiles
					' The five list reads start together and are awaited as a group; if any of
					' them throws, WhenAll rethrows and the method fails.
					Dim cats As Task(Of ObjectResult(Of List(Of Category))) = database.ReadStoryCategoriesAsync
					Dim pris As Task(Of ObjectResult(Of List(Of Category))) = database.ReadStoryPrioritiesAsync
					Dim bulls As Task(Of ObjectResult(Of List(Of Category))) = database.ReadBulletinCategoriesAsync
					Dim dests As Task(Of ObjectResult(Of List(Of Category))) = database.ReadDestinationsAsync
					Dim sends As Task(Of ObjectResult(Of List(Of News.SendTo.SendToLocation))) = database.ReadSendToLocationsAsync
					Await Task.WhenAll(cats, pris, bulls, dests, sends)
					' A list is replaced only when its read returned a result, so a failed read
					' keeps the default list on the new settings object.
					If cats.Result.Result IsNot Nothing Then sett.StoryCategories = cats.Result.Result
					If pris.Result.Result IsNot Nothing Then sett.StoryPriorities = pris.Result.Result
					If bulls.Result.Result IsNot Nothing Then sett.BulletinCategories = bulls.Result.Result
					If dests.Result.Result IsNot Nothing Then sett.Destinations = dests.Result.Result
					If sends.Result.Result IsNot Nothing Then sett.SendToLocations = sends.Result.Result
				End Using
			End Using
		End Using

		Return New ObjectResult(Of News.Database.NewsDatabaseSettings)(sett)
	End Function

	''' <summary>
	''' Writes every setting that ReadDatabaseSettingsAsync reads back, using the same defaults,
	''' then saves the five category and location lists concurrently. Each write helper reports its
	''' own failure through ReportError, which silentMode controls, and none of their Boolean
	''' results change the True returned here.
	''' </summary>
	Public Shared Async Function WriteDatabaseSettingsAsync(settings As News.Database.NewsDatabaseSettings, database As Database.NewsDatabase, silentMode As Boolean) As Task(Of BooleanResult)
		If settings Is Nothing OrElse database Is Nothing Then
			Return New BooleanResult With {.FailMessage = My.Resources.NewsResources.NoNewsDatabaseOrSettingsSpecifiedText}
		End If
		Dim mthd As DebugMode = DebugMode.Info
		___BRDebug.EnterMethod2(mthd)

		Using cn As SqlConnection = Await database.SharedSettings.FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(database.DatabaseName)
			' Each call deletes, updates or inserts one DatabaseSettings row on this shared
			' connection. The calls run one after another, because they are synchronous.
			WriteNumericSettingToDatabase(cn, "Stories.ReadWordsPerMinute", settings.ReadWordsPerMinute, 200, silentMode)
			WriteStringSettingToDatabase(cn, "Stories.StoryBodyFont", settings.StoryBodyFont.ToJson, "", silentMode)
			WriteStringSettingToDatabase(cn, "Stories.StoryHighlightFont", settings.StoryHighlightFont.ToJson, "", silentMode)
			' Joined with "|" to match the split used when reading. An empty list writes "", which
			' equals the default and so deletes the row.
			If settings.HighlightWords.Count > 0 Then
				WriteStringSettingToDatabase(cn, "Stories.HighlightWords", Join(settings.HighlightWords.ToArray, "|"), "", silentMode)
			Else
				WriteStringSettingToDatabase(cn, "Stories.HighlightWords", "", "", silentMode)
			End If
			WriteStringSettingToDatabase(cn, "Stories.HighlightWordsLastRead", settings.HighlightWordsLastRead, Now, silentMode)
			WriteBooleanSettingToDatabase(cn, "Audio.UpdateAudioWithStoryDetails", settings.UpdateAudioWithStoryDetails, False, silentMode)
			WriteBooleanSettingToDatabase(cn, "Audio.DeleteStoryAudio", settings.DeleteStoryAudio, True, silentMode)
			WriteBooleanSettingToDatabase(cn, "Audio.AlwaysCreatePeakFiles", settings.AlwaysCreatePeakFiles, False, silentMode)
			WriteBooleanSettingToDatabase(cn, "Audio.UpdateStoriesWithAudioChanges", settings.UpdateStoriesWithAudioChanges, True, silentMode)
			WriteBooleanSettingToDatabase(cn, "Audio.WarnForAudioInCaptureRange", settings.WarnForAudioInCaptureRange, True, silentMode)
			WriteBooleanSettingToDatabase(cn, "Audio.UseHighRate", settings.UseHighRateAudio, False, silentMode)
			WriteNumericSettingToDatabase(cn, "Audio.ArchiveAudioRangeStart", settings.ArchiveAudioRangeStart, 9900, silentMode)
			WriteNumericSettingToDatabase(cn, "Audio.ArchiveAudioRangeEnd", settings.ArchiveAudioRangeEnd, 9999, silentMode)
			'' User Story List Filters
			WriteBooleanSettingToDatabase(cn, "Stories.ShowUsed", settings.StoriesShowUsed, False, silentMode)
			WriteBooleanSettingToDatabase(cn, "Stories.WarnBodyNotWebBodyChanged", settings.WarnBodyNotWebBodyChanged, True, silentMode)
			WriteBooleanSettingToDatabase(cn, "Stories.WarnTitleNotWebTitleChanged", settings.WarnTitleNotWebTitleChanged, True, silentMode)
			WriteBooleanSettingToDatabase(cn, "Stories.WarnNoBody", settings.WarnNoBody, True, silentMode)
			WriteBooleanSettingToDatabase(cn, "Stories.WarnNoWebBody", settings.WarnNoWebBody, False, silentMode)
			WriteBooleanSettingToDatabase(cn, "Stories.WarnNoWebShortBody", settings.WarnNoWebShortBody, False, silentMode)
			WriteBooleanSettingToDatabase(cn, "Stories.WarnNoWebTitle", settings.WarnNoWebTitle, False, silentMode)
			WriteBooleanSettingToDatabase(cn, "Stories.WarnNoWebSubTitle", settings.WarnNoWebSubTitle, False, silentMode)
			WriteBooleanSettingToDatabase(cn, "Stories.WarnNoAudioOutCue", settings.WarnNoAudioOutCue, True, silentMode)

			WriteBooleanSettingToDatabase(cn, "Stories.AllowImages", settings.AllowImages, True, silentMode)
			WriteNumericSettingToDatabase(cn, "Stories.MaxImages", settings.MaxImages, 3, silentMode)
			WriteBooleanSettingToDatabase(cn, "Stories.RestrictImageSize", settings.RestrictImageSize, False, silentMode)
			WriteBooleanSettingToDatabase(cn, "Stories.RestrictMaxImages", settings.RestrictMaxImages, False, silentMode)
			WriteNumericSettingToDatabase(cn, "Stories.MaxImageWidth", settings.MaxImageWidth, 800, silentMode)
			WriteNumericSettingToDatabase(cn, "Stories.MaxImageHeight", settings.MaxImageHeight, 600, silentMode)
			' The colour is written as its integer ARGB text, the form the read side tries first.
			WriteStringSettingToDatabase(cn, "Stories.ImageBackColor", settings.ImageBackColour.ToString, Windows.Media.Colors.White.ToString, silentMode)

			WriteStringSettingToDatabase(cn, "Twitter.Username", settings.TwitterUsername, "", silentMode)
			WriteEnumSettingToDatabase(Of News.Database.NewsDatabaseSettings.TwitterPostFieldEnum)(cn, "Twitter.PostField", settings.TwitterPostField, News.Database.NewsDatabaseSettings.TwitterPostFieldEnum.Default, silentMode)
			WriteStringSettingToDatabase(cn, "Twitter.Prefix", settings.TwitterPrefix, "", silentMode)
			WriteStringSettingToDatabase(cn, "Twitter.Suffix", settings.TwitterSuffix, "", silentMode)
			WriteBooleanSettingToDatabase(cn, "Twitter.Enabled", settings.TwitterEnabled, False, silentMode)
			WriteBooleanSettingToDatabase(cn, "Twitter.UseAppAuth", settings.UseTwitterAppAuth, True, silentMode)
			WriteStringSettingToDatabase(cn, "Twitter.AccessToken", settings.TwitterAccessToken, "", silentMode)
			WriteStringSettingToDatabase(cn, "Twitter.AccessTokenSecret", settings.TwitterAccessTokenSecret, "", silentMode)

			'' most Facebook Settings are specific to profile so kept in user app
			WriteBooleanSettingToDatabase(cn, "Facebook.Enabled", settings.FacebookEnabled, False, silentMode)

			' The list saves start together and are awaited as a group before the connection's
			' Using block ends. An exception from any of them propagates out of this method.
			Dim catSave = database.WriteStoryCategoriesAsync(settings.StoryCategories)
			Dim prioritySave = database.WriteStoryPrioritiesAsync(settings.StoryPriorities)
			Dim bullCatSave = database.WriteBulletinCategoriesAsync(settings.BulletinCategories)
			Dim destCatSave = database.WriteCategoriesAsync(Global.GaldeLio.MyriadNewsDatabaseCore6.Database.CategoryTypeEnum.Destination, settings.Destinations)
			Dim sendSave = database.WriteSendToLocationsAsync(settings.SendToLocations, silentMode)
			Await Task.WhenAll(catSave, prioritySave, bullCatSave, destCatSave, sendSave)
		End Using
		Return New BooleanResult(True)
	End Function

	''' <summary>
	''' Stores the audio capture range with default 0, the same default the read side uses, so a 0
	''' bound removes its row. Errors are reported with silentMode True, and the result is True
	''' whenever a database is given.
	''' </summary>
	Public Shared Async Function WriteCaptureRangeAsync(startId As Integer, endId As Integer, database As Database.NewsDatabase) As Task(Of BooleanResult)
		If database Is Nothing Then
			Return New BooleanResult With {.FailMessage = My.Resources.NewsResources.NoNewsDatabaseOrSettingsSpecifiedText}
		End If
		Dim mthd As DebugMode = DebugMode.Info
		___BRDebug.EnterMethod2(mthd)
		Using cn As SqlConnection = Await database.SharedSettings.FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(database.DatabaseName)
			WriteNumericSettingToDatabase(cn, "Audio.AudioCaptureRangeStart", startId, 0, True)
			WriteNumericSettingToDatabase(cn, "Audio.AudioCaptureRangeEnd", endId, 0, True)
		End Using
		Dim r As New BooleanResult(True)
		___BRDebug.ExitMethod2(mthd)
		Return r
	End Function

End Class
