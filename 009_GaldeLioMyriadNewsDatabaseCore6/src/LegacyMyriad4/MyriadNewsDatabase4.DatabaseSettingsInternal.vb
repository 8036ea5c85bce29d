' Loads and saves the news database's settings, kept as keyed rows in the Settings table. The read
' path loads the whole table into a DataTable and wraps it in a SettingsReader. It then copies
' each known key into a new NewsDatabaseSettings object, falling back to a given value when the
' key can't be supplied. The write path pushes each value through WriteSettingToDatabase or
' NewsDbCoreShared.WriteNumericSettingToDatabase on one connection inside a TransactionScope. Both
' paths depend on the same dotted key strings, so renaming a key on one side only makes the other
' side see its default.
#Region "Imports"
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Transactions
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Database
#End Region

Namespace LegacyMyriad4
Partial Public Class MyriadNewsDatabase4
  Implements INewsDatabase, INewsSr6, INotifyPropertyChanged

#Region "Methods"

#Region "Read Settings"
  ''' <summary>
  ''' Builds a fresh settings object on every call, so callers always get the stored state rather
  ''' than a cached copy. Each GetSetting call pairs a key with the default used when that key
  ''' yields no value.
  ''' </summary>
  Private Async Function ReadDatabaseSettingsInternalAsync() As Task(Of NewsDatabaseSettings)
    Dim settings As New NewsDatabaseSettings
    Using conn = Await GetNewDbConnectionAsync(), cmd As New SqlCommand("SELECT * FROM [Settings]", conn)
      Using rdr = Await cmd.ExecuteReaderRetryAsync(5, 250), datatable As New DataTable
        ' DataTable.Load consumes the reader in one pass, so every row is in memory before any
        ' lookups run and the reader is finished before the Using block ends.
        datatable.Load(rdr)
        Dim sr As New SettingsReader(datatable, 0, 1)

        settings.AudioCaptureRangeStart = sr.GetSetting(Of Integer)("Audio.CaptureRangeStart", 0)
        settings.AudioCaptureRangeEnd = sr.GetSetting(Of Integer)("Audio.CaptureRangeEnd", 0)
        settings.AlwaysCreatePeakFiles = sr.GetSetting(Of Boolean)("Audio.AlwaysCreatePeakFiles", False)
        settings.ArchiveAudioRangeStart = sr.GetSetting(Of Integer)("Audio.ArchiveAudioRangeStart", 9900)
        settings.ArchiveAudioRangeEnd = sr.GetSetting(Of Integer)("Audio.ArchiveAudioRangeEnd", 9999)
        settings.DeleteStoryAudio = sr.GetSetting(Of Boolean)("Audio.DeleteStoryAudio", False)
        settings.UpdateAudioWithStoryDetails = sr.GetSetting(Of Boolean)("Audio.UpdateAudioWithStoryDetails", False)
        settings.UpdateStoriesWithAudioChanges = sr.GetSetting(Of Boolean)("Audio.UpdateStoriesWithAudioChanges", True)
        settings.WarnForAudioInCaptureRange = sr.GetSetting(Of Boolean)("Audio.WarnForAudioInCaptureRange", True)

        settings.AllowImages = sr.GetSetting(Of Boolean)("Stories.DisplayImagesPanel", True)
        settings.ImageBackColour = sr.GetSetting(Of Integer)("Stories.ImageBackColour", -1)
        settings.MaxImages = sr.GetSetting(Of Integer)("Stories.MaxImages", 3)
        settings.MaxImageWidth = sr.GetSetting(Of Integer)("Stories.ImageWidth", 800)
        settings.MaxImageHeight = sr.GetSetting(Of Integer)("Stories.ImageHeight", 600)
        settings.RestrictImageSize = sr.GetSetting(Of Boolean)("Stories.FixedImageSize", False)
        settings.RestrictMaxImages = sr.GetSetting(Of Boolean)("Stories.RestrictMaxImages", False)

        ' Highlight words are stored as one pipe-delimited string, the same format the write path
        ' produces with Join.
        Dim str As String = sr.GetSetting("Stories.HighlightWords", "")
        ' Entries that are empty or whitespace-only are dropped, and exact duplicates are removed
        ' using the default case-sensitive comparison. Entries themselves are not trimmed. For
        ' example "cat||Dog| |cat| cat" gives "cat", "Dog" and " cat".
        Dim words = Split(str, "|").Where(Function(w) w.Trim.Length > 0).Distinct.ToList
        ' When nothing survives, the list already on the settings object is cleared in place
        ' rather than replaced with the empty result.
        If words.Any Then
          settings.HighlightWords = words
        Else
          settings.HighlightWords.Clear()
        End If

        settings.FacebookEnabled = sr.GetSetting(Of Boolean)("Facebook.Enabled", False)

        settings.TwitterEnabled = sr.GetSetting(Of Boolean)("Twitter.Enabled", False)
        ' The enum is read with ShortBody as the default, matching the default the write path
        ' passes for this key.
        settings.TwitterPostField = sr.GetSetting(Of NewsDatabaseSettings.TwitterPostFieldEnum)("Twitter.PostField", NewsDatabaseSettings.TwitterPostFieldEnum.ShortBody)
        settings.TwitterPrefix = sr.GetSetting("Twitter.Prefix", "")
        settings.TwitterSuffix = sr.GetSetting("Twitter.Suffix", "")
        settings.TwitterUsername = sr.GetSetting("Twitter.Username", "")
        settings.TwitterAccessToken = sr.GetSetting("Twitter.AccessToken", "")
        settings.TwitterAccessTokenSecret = sr.GetSetting("Twitter.AccessTokenSecret", "")
        settings.UseTwitterAppAuth = sr.GetSetting(Of Boolean)("Twitter.UseAppAuth", True)


        ' In VB, comparing a string with "" using > is true only for a non-empty string, and
        ' Nothing compares equal to "". An empty setting therefore skips FromJson and leaves
        ' StoryBodyFont at whatever NewsDatabaseSettings already holds.
        str = sr.GetSetting("Stories.StoryBodyFont", "")
        If str > "" Then
          settings.StoryBodyFont = HtmlFont.FromJson(str)
        End If

        ' Unlike the body font, the highlight font gets an explicit fallback when the stored JSON
        ' is empty. This fallback is a Tahoma font in red.
        str = sr.GetSetting("Stories.StoryHighlightFont", "")
        If str > "" Then
          settings.StoryHighlightFont = HtmlFont.FromJson(str)
        Else
          settings.StoryHighlightFont = New HtmlFont("Tahoma", System.Windows.Media.Colors.Red, True, False, False, 12)
        End If

        settings.StoriesShowUsed = sr.GetSetting(Of Boolean)("Stories.ShowUsed", False)

        settings.WarnTitleNotWebTitleChanged = sr.GetSetting(Of Boolean)("Stories.WarnTitleNotWebTitleChanged", True)
        settings.WarnBodyNotWebBodyChanged = sr.GetSetting(Of Boolean)("Stories.WarnBodyNotWebBodyChanged", True)

        settings.WarnNoBody = sr.GetSetting(Of Boolean)("Stories.WarnNoBody", True)

        settings.WarnNoAudioOutCue = sr.GetSetting(Of Boolean)("Stories.WarnNoAudioOutCue", True)
        settings.WarnNoWebTitle = sr.GetSetting(Of Boolean)("Stories.WarnNoWebTitle", False)
        settings.WarnNoWebSubTitle = sr.GetSetting(Of Boolean)("Stories.WarnNoWebSubTitle", False)
        settings.WarnNoWebBody = sr.GetSetting(Of Boolean)("Stories.WarnNoWebBody", False)
        settings.WarnNoWebShortBody = sr.GetSetting(Of Boolean)("Stories.WarnNoWebShortBody", False)

        ' These character thresholds default to 254 when read.
        settings.WebTitleWarnChars = sr.GetSetting(Of Integer)("Stories.WebTitleWarnChars", 254)
        settings.WebTitleLimitChars = sr.GetSetting(Of Integer)("Stories.WebTitleLimitChars", 254)
        settings.WebSubTitleWarnChars = sr.GetSetting(Of Integer)("Stories.WebSubTitleWarnChars", 254)
        settings.WebSubTitleLimitChars = sr.GetSetting(Of Integer)("Stories.WebSubTitleLimitChars", 254)

        ' This setting lives on the nested Bulletins object rather than directly on settings.
        settings.Bulletins.AnywhereBulletinReaderUseHighRateAudio = sr.GetSetting(Of Boolean)("Bulletins.AnywhereBulletinReaderUseHighRateAudio", False)

      End Using

    End Using
    ' By this point both Using blocks have disposed the reader, table, command and connection.
    ' Only the filled settings object leaves the method.
    Return settings
  End Function
#End Region

#Region "Write Settings"
  ''' <summary>
  ''' Returns False only when settings is Nothing. Otherwise it returns True once the scope has been
  ''' completed. Any exception from a write propagates to the caller instead of producing False.
  ''' </summary>
  Private Async Function WriteDatabaseSettingsInternalAsync(settings As NewsDatabaseSettings) As Task(Of Boolean)
    If settings Is Nothing Then Return False
    Await Task.CompletedTask

    ' TransactionScopeAsyncFlowOption.Enabled lets the ambient transaction flow across the Await
    ' below. Without it, resuming on another thread inside the scope would fail when the scope is
    ' disposed.
    Using scope As New TransactionScope(TransactionScopeAsyncFlowOption.Enabled)
      Using conn = Await GetNewDbConnectionAsync()
        ' Integer-style values go through the shared numeric helper and the rest go through
        ' WriteSettingToDatabase. Each call passes the key, the current value and a default.
        NewsDbCoreShared.WriteNumericSettingToDatabase(conn, "Audio.CaptureRangeStart", settings.AudioCaptureRangeStart, 0, False)
        NewsDbCoreShared.WriteNumericSettingToDatabase(conn, "Audio.CaptureRangeEnd", settings.AudioCaptureRangeEnd, 0, False)

        NewsDbCoreShared.WriteNumericSettingToDatabase(conn, "Stories.ReadWordsPerMinute", settings.ReadWordsPerMinute, 200, False)

        WriteSettingToDatabase(conn, "Stories.StoryBodyFont", settings.StoryBodyFont.ToJson, "", False)
        WriteSettingToDatabase(conn, "Stories.StoryHighlightFont", settings.StoryHighlightFont.ToJson, "", False)
        ' The words are joined with "|" so the read path's Split restores them. For example "cat"
        ' and "Dog" become "cat|Dog". A word that itself contains "|" would come back as two
        ' words. An empty list is written as an empty string.
        If settings.HighlightWords.Count > 0 Then
          WriteSettingToDatabase(conn, "Stories.HighlightWords", Join(settings.HighlightWords.ToArray, "|"), "", False)
        Else
          WriteSettingToDatabase(conn, "Stories.HighlightWords", "", "", False)
        End If
        ' Now is passed as the default for this date setting.
        WriteSettingToDatabase(conn, "Stories.HighlightWordsLastRead", settings.HighlightWordsLastRead, Now, False)
        WriteSettingToDatabase(conn, "Stories.ShowUsed", settings.StoriesShowUsed, False, False)

        WriteSettingToDatabase(conn, "Audio.UpdateAudioWithStoryDetails", settings.UpdateAudioWithStoryDetails, False, False)
        WriteSettingToDatabase(conn, "Audio.DeleteStoryAudio", settings.DeleteStoryAudio, False, False)
        WriteSettingToDatabase(conn, "Audio.AlwaysCreatePeakFiles", settings.AlwaysCreatePeakFiles, False, False)
        WriteSettingToDatabase(conn, "Audio.UpdateStoriesWithAudioChanges", settings.UpdateStoriesWithAudioChanges, True, False)
        WriteSettingToDatabase(conn, "Audio.WarnForAudioInCaptureRange", settings.WarnForAudioInCaptureRange, True, False)

        NewsDbCoreShared.WriteNumericSettingToDatabase(conn, "Audio.ArchiveAudioRangeStart", settings.ArchiveAudioRangeStart, 9900, False)
        NewsDbCoreShared.WriteNumericSettingToDatabase(conn, "Audio.ArchiveAudioRangeEnd", settings.ArchiveAudioRangeEnd, 9999, False)

        WriteSettingToDatabase(conn, "Stories.WarnBodyNotWebBodyChanged", settings.WarnBodyNotWebBodyChanged, True, False)
        WriteSettingToDatabase(conn, "Stories.WarnTitleNotWebTitleChanged", settings.WarnTitleNotWebTitleChanged, True, False)

        WriteSettingToDatabase(conn, "Stories.WarnNoBody", settings.WarnNoBody, True, False)

        WriteSettingToDatabase(conn, "Stories.WarnNoWebBody", settings.WarnNoWebBody, False, False)
        WriteSettingToDatabase(conn, "Stories.WarnNoWebShortBody", settings.WarnNoWebShortBody, False, False)
        WriteSettingToDatabase(conn, "Stories.WarnNoWebTitle", settings.WarnNoWebTitle, False, False)
        WriteSettingToDatabase(conn, "Stories.WarnNoWebSubTitle", settings.WarnNoWebSubTitle, False, False)

        WriteSettingToDatabase(conn, "Stories.WarnNoAudioOutCue", settings.WarnNoAudioOutCue, True, False)

        ' These four keys are written with 1000 as the default value argument.
        WriteSettingToDatabase(conn, "Stories.WebTitleWarnChars", settings.WebTitleWarnChars, 1000, False)
        WriteSettingToDatabase(conn, "Stories.WebTitleLimitChars", settings.WebTitleLimitChars, 1000, False)
        WriteSettingToDatabase(conn, "Stories.WebSubTitleWarnChars", settings.WebSubTitleWarnChars, 1000, False)
        WriteSettingToDatabase(conn, "Stories.WebSubTitleLimitChars", settings.WebSubTitleLimitChars, 1000, False)

        WriteSettingToDatabase(conn, "Stories.DisplayImagesPanel", settings.AllowImages, True, False)
        NewsDbCoreShared.WriteNumericSettingToDatabase(conn, "Stories.MaxImages", settings.MaxImages, 3, False)
        WriteSettingToDatabase(conn, "Stories.FixedImageSize", settings.RestrictImageSize, False, False)
        WriteSettingToDatabase(conn, "Stories.RestrictMaxImages", settings.RestrictMaxImages, False, False)
        NewsDbCoreShared.WriteNumericSettingToDatabase(conn, "Stories.ImageWidth", settings.MaxImageWidth, 800, False)
        NewsDbCoreShared.WriteNumericSettingToDatabase(conn, "Stories.ImageHeight", settings.MaxImageHeight, 600, False)
        WriteSettingToDatabase(conn, "Stories.ImageBackColour", settings.ImageBackColour, -1, False)

        WriteSettingToDatabase(conn, "Twitter.Username", settings.TwitterUsername, "", False)
        ' The enum value is passed straight through, with the same ShortBody default the read path
        ' uses.
        WriteSettingToDatabase(conn, "Twitter.PostField", settings.TwitterPostField, NewsDatabaseSettings.TwitterPostFieldEnum.ShortBody, False)
        WriteSettingToDatabase(conn, "Twitter.Prefix", settings.TwitterPrefix, "", False)
        WriteSettingToDatabase(conn, "Twitter.Suffix", settings.TwitterSuffix, "", False)
        WriteSettingToDatabase(conn, "Twitter.Enabled", settings.TwitterEnabled, False, False)
        WriteSettingToDatabase(conn, "Twitter.UseAppAuth", settings.UseTwitterAppAuth, True, False)
        WriteSettingToDatabase(conn, "Twitter.AccessToken", settings.TwitterAccessToken, "", False)
        WriteSettingToDatabase(conn, "Twitter.AccessTokenSecret", settings.TwitterAccessTokenSecret, "", False)

        WriteSettingToDatabase(conn, "Facebook.Enabled", settings.FacebookEnabled, False, False)

        With settings.Bulletins
          ' The Boolean is converted with CStr, giving "True" or "False", and the default becomes
          ' "False". The read path parses this value back as a Boolean.
          WriteSettingToDatabase(conn, "Bulletins.AnywhereBulletinReaderUseHighRateAudio", CStr(.AnywhereBulletinReaderUseHighRateAudio), CStr(False), False)
        End With

      End Using
      ' Complete is reached only if every write above returned without throwing. If the scope is
      ' disposed without it, the transaction is not committed.
      scope.Complete()
    End Using
    ' Reaching this line means the scope was completed and disposed without an exception.
    Return True
  End Function

#End Region

#End Region

End Class
End Namespace
