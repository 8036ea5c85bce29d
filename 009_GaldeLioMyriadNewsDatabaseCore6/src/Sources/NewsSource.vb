' Holds one news capture source's identity, settings and runtime state as change-notifying
' properties that a UI can bind to. InitialiseSource must run before the source does any work: it
' sets up logging, loads the processed story and audio lists stored beside the configuration file,
' builds the source descriptions, initialises the text configuration, sets the status to Active
' and starts the one-shot periodic timer. Setting IsEnabled creates or cancels the token source
' used for story checks. Temporary files gathered in _TempFiles are removed by DeleteTempFiles.
' The check-now command stays enabled only while no check is in progress.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Common6.DirectoryInfoExEnums
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Database
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Legacy
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6.Database
Imports GaldeLio.MyriadNewsDatabaseCore6.News
Imports FluentFTP

Namespace Sources

<DebuggerDisplay("ID {Reference}:{Name}")>
Partial Public Class NewsSource
  Implements INotifyPropertyChanged, IDisposable
  Implements IProgress(Of FtpProgress)

  ''' <summary>
  ''' Public Event so that we can tell anyone listening that and how much of something is happening
  ''' </summary>
  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  ''' <summary>
  ''' Raises the change without touching IsEdited, so runtime and status properties use this and
  ''' never mark the source as edited.
  ''' </summary>
  Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub


  ''' <summary>
  ''' Sets IsEdited before raising, so user-facing settings such as Name mark the source edited.
  ''' Because the IsEdited setter only notifies on a real change, a run of edits raises one IsEdited
  ''' notification.
  ''' </summary>
  Protected Friend Sub NotifyEditedPropertyChanged(ByVal propName As String)
    IsEdited = True
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub

  ''' <summary>
  ''' Equals 50 × 1024 × 1024.
  ''' </summary>
  Public Const NEWS_MAX_STORY_TEXT_SIZE As Integer = 52428800

  ReadOnly _ObjectWatcher As New ObjectWatcher(Me)


  ''' <summary>
  ''' A new instance is assigned each time IsEnabled is set to True, and the current one is
  ''' cancelled when it is set to False.
  ''' </summary>
  Friend Property CheckForNewStoriesCts As CancellationTokenSource
  Friend ReadOnly Property FtpClient As AsyncFtpClient
  ''' <summary>
  ''' Created signalled (True), so waits on it pass straight through until something resets it.
  ''' </summary>
  Private _CanStopEvent As New ManualResetEventSlim(True)

  Private _LastRecordedMediaId As Integer

  ''' <summary>
  ''' DeleteTempFiles drops every entry from this list, whether or not the file could be deleted.
  ''' </summary>
  Private ReadOnly _TempFiles As New List(Of String)()

  Private _HtmlHelper As New HtmlHelper()
  Public Sub New()
    Configuration = New NewsSourceConfiguration

    Progress = New ProgressClass With {
      .MultiLineCaption = Nothing
    }

    ' A failure to initialise the HTML helper is swallowed so the source can still be constructed
    ' without it.
    Try
      _HtmlHelper.InitialiseViaDispatcher()

    Catch ex As Exception

    End Try

    ' AutoReset False makes the 250 ms timer fire once per Start, so it has to be started again to
    ' fire again; InitialiseSource gives it its first start.
    _PeriodicTimer = New System.Timers.Timer(250) With {
          .AutoReset = False
        }
  End Sub

  Private _NewsDatabase As NewsDatabase

  Public Property NewsDatabase As NewsDatabase
    Get
      Return _NewsDatabase
    End Get
    Set(value As NewsDatabase)
      ' The Is Nothing test guards the Equals call, and it also means a Nothing field assigned
      ' Nothing still raises a notification; the other reference-typed setters follow the same
      ' pattern.
      If _NewsDatabase Is Nothing OrElse Not _NewsDatabase.Equals(value) Then
        _NewsDatabase = value
        NotifyPropertyChanged(NameOf(NewsDatabase))
      End If
    End Set
  End Property

  Private _Reference As Integer

  Public Property Reference As Integer
    Get
      Return _Reference
    End Get
    Set(value As Integer)
      If Not _Reference.Equals(value) Then
        _Reference = value
        NotifyPropertyChanged(NameOf(Reference))
      End If
    End Set
  End Property

  Private _Name As String = My.Resources.NewsResources.UntitledNewsSourceText

  Public Property Name As String
    Get
      Return _Name
    End Get
    Set(value As String)
      ' Name and ConfigurationFile go through the edited notification, so changing either marks
      ' the source as edited.
      If _Name Is Nothing OrElse Not _Name.Equals(value) Then
        _Name = value
        NotifyEditedPropertyChanged(NameOf(Name))
      End If
    End Set
  End Property

  Private _ConfigurationFile As String = ""

  Public Property ConfigurationFile As String
    Get
      Return _ConfigurationFile
    End Get
    Set(value As String)
      If _ConfigurationFile Is Nothing OrElse Not _ConfigurationFile.Equals(value) Then
        _ConfigurationFile = value
        NotifyEditedPropertyChanged(NameOf(ConfigurationFile))
      End If
    End Set
  End Property

  Private _IsEnabled As Boolean = True
  Public Property IsEnabled As Boolean
    Get
      Return _IsEnabled
    End Get
    Set(value As Boolean)
      If Not _IsEnabled.Equals(value) Then
        _IsEnabled = value
        ' Enabling stamps the last-checked time with the current UTC time, and the setter also
        ' raises the local-time notification.
        If _IsEnabled Then LastCheckedDateUtc = DateTime.UtcNow
        NotifyPropertyChanged(NameOf(IsEnabled))
      End If

      ' Everything from here runs on every assignment, even when the value is unchanged. For
      ' example, setting True twice creates two token sources, resets progress twice and logs
      ' "enabled" twice.
      If _IsEnabled Then
        CheckForNewStoriesCts = New CancellationTokenSource
      Else
        ' The null-conditional call handles the case where no token source has been created yet.
        CheckForNewStoriesCts?.Cancel()
      End If

      Progress.CurrentActionProgress = 0
      Progress.MultiLineCaption = Nothing

      If IsEnabled Then
        AddToLog(Localisation.My.Resources.GeneralResources.EnabledText)
        Console.WriteLine(String.Format(My.Resources.NewsResources.SourceValueIsEnabledText, Name))
      Else
        AddToLog(Localisation.My.Resources.GeneralResources.DisabledText)
        Console.WriteLine(String.Format(My.Resources.NewsResources.SourceValueIsDisabledText, Name))
      End If
    End Set
  End Property

  Private _IsCollapsed As Boolean

  Public Property IsCollapsed As Boolean
    Get
      Return _IsCollapsed
    End Get
    Set(value As Boolean)
      If Not _IsCollapsed.Equals(value) Then
        _IsCollapsed = value
        NotifyPropertyChanged(NameOf(IsCollapsed))
      End If
    End Set
  End Property

  Private _IsEdited As Boolean


  Public Property IsEdited As Boolean
    Get
      Return _IsEdited
    End Get
    Set(value As Boolean)
      If Not _IsEdited.Equals(value) Then
        _IsEdited = value
        NotifyPropertyChanged(NameOf(IsEdited))
      End If
    End Set
  End Property

  ''' <summary>
  ''' The defaults give a media ID range of 9501 to 9999. Both range setters mark the source edited.
  ''' </summary>
  Private _MediaRangeStartId As Integer = 9501

  Public Property MediaRangeStartId As Integer
    Get
      Return _MediaRangeStartId
    End Get
    Set(value As Integer)
      If Not _MediaRangeStartId.Equals(value) Then
        _MediaRangeStartId = value
        NotifyEditedPropertyChanged(NameOf(MediaRangeStartId))
      End If
    End Set
  End Property

  Private _MediaRangeEndId As Integer = 9999

  Public Property MediaRangeEndId As Integer
    Get
      Return _MediaRangeEndId
    End Get
    Set(value As Integer)
      If Not _MediaRangeEndId.Equals(value) Then
        _MediaRangeEndId = value
        NotifyEditedPropertyChanged(NameOf(MediaRangeEndId))
      End If
    End Set
  End Property

  Private _LastCheckedDateUtc As DateTime

  Public Property LastCheckedDateUtc As DateTime
    Get
      Return _LastCheckedDateUtc
    End Get
    Set(value As DateTime)
      If Not _LastCheckedDateUtc.Equals(value) Then
        _LastCheckedDateUtc = value
        NotifyPropertyChanged(NameOf(LastCheckedDateUtc))
        NotifyPropertyChanged(NameOf(LastCheckedDateLocal))
      End If
    End Set
  End Property

  Public ReadOnly Property LastCheckedDateLocal As DateTime?
    Get
      ' The backing field is not nullable, so this always has a value. After InitialiseSource it
      ' is the local form of DateTime.MinValue.
      Return _LastCheckedDateUtc.ToLocalTime
    End Get
  End Property

  Private _LastSuccessfulImportDateUtc As DateTime?

  Public Property LastSuccessfulImportDateUtc As DateTime?
    Get
      Return _LastSuccessfulImportDateUtc
    End Get
    Set(value As DateTime?)
      If Not _LastSuccessfulImportDateUtc.Equals(value) Then
        _LastSuccessfulImportDateUtc = value
        NotifyPropertyChanged(NameOf(LastSuccessfulImportDateUtc))
        NotifyPropertyChanged(NameOf(LastSuccessfulImportDateLocal))
        ' HasLastSuccessfulImportDate and LastSuccessfulImportText are derived from the date, so
        ' they are notified here too.
        NotifyPropertyChanged(NameOf(HasLastSuccessfulImportDate))
        NotifyPropertyChanged(NameOf(LastSuccessfulImportText))
      End If
    End Set
  End Property

  Public ReadOnly Property HasLastSuccessfulImportDate As Boolean
    Get
      ' A stored DateTime.MinValue counts as no import, the same as Nothing.
      Return _LastSuccessfulImportDateUtc.HasValue AndAlso _LastSuccessfulImportDateUtc > DateTime.MinValue
    End Get
  End Property

  Public ReadOnly Property LastSuccessfulImportDateLocal As DateTime?
    Get
      If _LastSuccessfulImportDateUtc IsNot Nothing Then
        Return LastSuccessfulImportDateUtc.Value.ToLocalTime()
      Else
        Return Nothing
      End If
    End Get
  End Property

  Private _LastSuccessfulImportStoryId As Integer?

  Public Property LastSuccessfulImportStoryId As Integer?
    Get
      Return _LastSuccessfulImportStoryId
    End Get
    Set(value As Integer?)
      If Not _LastSuccessfulImportStoryId.Equals(value) Then
        _LastSuccessfulImportStoryId = value
        NotifyPropertyChanged(NameOf(LastSuccessfulImportStoryId))
      End If
    End Set
  End Property
  Private _LastSuccessfulImportMediaId As Integer?

  Public Property LastSuccessfulImportMediaId As Integer?
    Get
      Return _LastSuccessfulImportMediaId
    End Get
    Set(value As Integer?)
      If Not _LastSuccessfulImportMediaId.Equals(value) Then
        _LastSuccessfulImportMediaId = value
        NotifyPropertyChanged(NameOf(LastSuccessfulImportMediaId))
        ' The text depends on both the media ID and the import date, so both setters notify it.
        NotifyPropertyChanged(NameOf(LastSuccessfulImportText))
      End If
    End Set
  End Property

  Public ReadOnly Property LastSuccessfulImportText As String
    Get
      ' Shows the media ID followed by the local import time in the fixed HH:MM format in
      ' brackets. It reads the import date's Value, so that date must be set whenever the media ID
      ' is.
      If LastSuccessfulImportMediaId.HasValue Then
        Return $"{ModGeneral.ToInvariantString(_LastSuccessfulImportMediaId.Value)} ({_LastSuccessfulImportDateUtc.Value.ToLocalTime.ToFixedFormat(DateFormatEnum.dfHHMM)})"
      Else
        Return Nothing
      End If

    End Get
  End Property

  Private _TimeToNextCheck As String = ""

  Public Property TimeToNextCheck As String
    Get
      Return _TimeToNextCheck
    End Get
    Set(value As String)
      If _TimeToNextCheck Is Nothing OrElse Not _TimeToNextCheck.Equals(value) Then
        _TimeToNextCheck = value
        NotifyPropertyChanged(NameOf(TimeToNextCheck))
      End If
    End Set
  End Property
  Private _LastModifiedDateUtc As DateTime?

  Public Property LastModifiedDateUtc As DateTime?
    Get
      Return _LastModifiedDateUtc
    End Get
    Friend Set(value As DateTime?)
      If Not _LastModifiedDateUtc.Equals(value) Then
        _LastModifiedDateUtc = value
        NotifyPropertyChanged(NameOf(LastModifiedDateUtc))
      End If
    End Set
  End Property

  Private WithEvents _configuration As New NewsSourceConfiguration

  Public Event SettingsPropertyChanged As EventHandler(Of PropertyChangedEventArgs)

  ''' <summary>
  ''' Forwards the configuration object's changes as SettingsPropertyChanged. Because _configuration
  ''' is WithEvents, replacing it through Configuration moves this handler to the new object.
  ''' </summary>
  Private Sub _configuration_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _configuration.PropertyChanged
    RaiseEvent SettingsPropertyChanged(sender, e)
  End Sub

  Public Property Configuration As NewsSourceConfiguration
    Get
      Return _configuration
    End Get
    Set(value As NewsSourceConfiguration)
      If _configuration Is Nothing OrElse Not _configuration.Equals(value) Then
        _configuration = value
        NotifyPropertyChanged(NameOf(Configuration))
      End If
    End Set
  End Property

  Public ApplicationUser As MyriadUser

  Private _TextSourceDescription As String

  Public Property TextSourceDescription As String
    Get
      Return _TextSourceDescription
    End Get
    Set(value As String)
      If _TextSourceDescription Is Nothing OrElse Not _TextSourceDescription.Equals(value) Then
        _TextSourceDescription = value
        NotifyPropertyChanged(NameOf(TextSourceDescription))
      End If
    End Set
  End Property

  Private _AudioSourceDescription As String

  Public Property AudioSourceDescription As String
    Get
      Return _AudioSourceDescription
    End Get
    Set(value As String)
      If _AudioSourceDescription Is Nothing OrElse Not _AudioSourceDescription.Equals(value) Then
        _AudioSourceDescription = value
        NotifyPropertyChanged(NameOf(AudioSourceDescription))
      End If
    End Set
  End Property

  Private _LastStoryScan As DateTime?

  Public Property LastStoryScan As DateTime?
    Get
      Return _LastStoryScan
    End Get
    Set(value As DateTime?)
      If _LastStoryScan Is Nothing OrElse Not _LastStoryScan.Equals(value) Then
        _LastStoryScan = value
        NotifyPropertyChanged(NameOf(LastStoryScan))
      End If
    End Set
  End Property

  Private _LastAudioScan As DateTime?

  Public Property LastAudioScan As DateTime?
    Get
      Return _LastAudioScan
    End Get
    Set(value As DateTime?)
      If _LastAudioScan Is Nothing OrElse Not _LastAudioScan.Equals(value) Then
        _LastAudioScan = value
        NotifyPropertyChanged(NameOf(LastAudioScan))
      End If
    End Set
  End Property

  Private _LastCapturedStoryTitle As String

  Public Property LastCapturedStoryTitle As String
    Get
      Return _LastCapturedStoryTitle
    End Get
    Set(value As String)
      If _LastCapturedStoryTitle Is Nothing OrElse Not _LastCapturedStoryTitle.Equals(value) Then
        _LastCapturedStoryTitle = value
        NotifyPropertyChanged(NameOf(LastCapturedStoryTitle))
      End If
    End Set
  End Property

  Private _Logging As New AppLog


  Public Property Logging As AppLog
    Get
      Return _Logging
    End Get
    Set(value As AppLog)
      If _Logging Is Nothing OrElse Not _Logging.Equals(value) Then
        _Logging = value
        NotifyPropertyChanged(NameOf(Logging))
      End If
    End Set
  End Property

  Private _LoggingBasePath As String

  Public ReadOnly Property LoggingBasePath As String
    Get
      Return _LoggingBasePath
    End Get
  End Property


  Private _Status As StatusEnum = StatusEnum.Stopped

  Public Property Status As StatusEnum
    Get
      Return _Status
    End Get
    Set(value As StatusEnum)
      If Not _Status.Equals(value) Then
        _Status = value
        ' Each real status change is also written to the debug output.
        ___BRDebug.Append2(DebugMode.Debug, String.Format("Source Status is now {0}", _Status))
        NotifyPropertyChanged(NameOf(Status))
      End If
    End Set
  End Property


  Private _Progress As ProgressClass

  Public Property Progress As ProgressClass
    Get
      Return _Progress
    End Get
    Set(value As ProgressClass)
      If _Progress Is Nothing OrElse Not _Progress.Equals(value) Then
        _Progress = value
        NotifyPropertyChanged(NameOf(Progress))
      End If
    End Set
  End Property

  ''' <summary>
  ''' Returns False only when Configuration is Nothing. Any failure inside the Try is caught and
  ''' logged, and the function still returns True, so callers learn of such failures only from the
  ''' log.
  ''' </summary>
  Public Function InitialiseSource(baseLoggingPath As String) As Boolean
    ___BRDebug.EnterMethod2(DebugMode.Debug, "", "InitialiseSource", "D:\Developer\Repos\MyriadPlayout6\MyriadNewsDatabaseCore6\Capture\Sources\NewsSource.vb", 481)

    If Configuration Is Nothing Then
      ___BRDebug.ExitMethod2(DebugMode.Debug, "No settings", "InitialiseSource", "D:\Developer\Repos\MyriadPlayout6\MyriadNewsDatabaseCore6\Capture\Sources\NewsSource.vb", 484)
      Return False
    End If

    ___BRDebug.Append($"Starting Source '{Name}'", DebugMode.Debug, DebugIndent.None)

    _LoggingBasePath = baseLoggingPath

    ' The log file is named after the sanitised source name, rolls daily and is appended to.
    Logging.SetupLogging(baseLoggingPath, ___BRGeneral.SanitiseFilename(Name, ""), AppLog.FileFlags.Daily Or AppLog.FileFlags.Append, False)

    Try
      ' Example: ConfigurationFile "D:\cfg\Local.xml" gives <News folder>\Sources\Local, to which
      ' ".dsl" is added for processed stories and ".dal" for processed audio. A NewsDatabase of
      ' Nothing throws here and is caught below.
      Dim fileNameAndPath As String = Path.Combine(NewsDatabase.FileLocations.News, "Sources", Path.GetFileNameWithoutExtension(ConfigurationFile))

      If Configuration.TextConfiguration IsNot Nothing Then
        Configuration.LoadProcessedStoryList(fileNameAndPath & ".dsl")
      End If

      If Configuration.AudioConfiguration IsNot Nothing Then
        Configuration.LoadProcessedAudioList(fileNameAndPath & ".dal")
      End If

      ' Resets the last-checked time to MinValue, which marks the source as not yet checked since
      ' initialisation.
      LastCheckedDateUtc = DateTime.MinValue

      UpdateSourcesDescriptions()

      If Configuration.TextConfiguration IsNot Nothing Then
        ' Blocks the calling thread until the asynchronous text initialisation finishes. If it
        ' fails, Task.WaitAll throws an AggregateException, which the Catch below logs.
        Task.WaitAll(New Task() {Configuration.TextConfiguration.InitialiseAsync(Me)})
      End If


      ' The status only becomes Active, and the timer only starts, when every earlier step
      ' succeeded. After an exception the status keeps its previous value and the timer stays
      ' stopped.
      Status = StatusEnum.Active

      AddToLog(String.Format(Localisation.My.Resources.GeneralResources.InitialiseValueText, Name))
      _PeriodicTimer.Start()
    Catch ex As Exception
      AddToLog(String.Format(Localisation.My.Resources.GeneralResources.FailedToInitialiseValueErrorText, Name, ex.Message))
    End Try

    ___BRDebug.ExitMethod2(DebugMode.Debug, "", "InitialiseSource", "D:\Developer\Repos\MyriadPlayout6\MyriadNewsDatabaseCore6\Capture\Sources\NewsSource.vb", 526)
    Return True
  End Function

  ''' <summary>
  ''' Builds the display text for both sources. Any type without a matching case keeps the "--"
  ''' placeholder.
  ''' </summary>
  Private Sub UpdateSourcesDescriptions()
    Dim textsource As String = "--"
    Dim audiosource As String = "--"
    Select Case Configuration.TextConfigurationType
      Case NewsSourceTextBase.TextSourceTypeEnum.PAMediaUk
        textsource = "PA Media (UK)"

      Case NewsSourceTextBase.TextSourceTypeEnum.RssFeed
        Dim rssSettings As TextSourceRss = TryCast(Configuration.TextConfiguration, TextSourceRss)

        If rssSettings IsNot Nothing Then
          ' Exactly one feed shows its URI. Any other count, including zero, shows the
          ' multiple-feeds text.
          If rssSettings.RssFeeds.Count = 1 Then
            textsource = rssSettings.RssFeeds.Item(0).SourceUri
          Else
            textsource = My.Resources.NewsResources.MultipleFeedsText
          End If
        End If
      Case NewsSourceTextBase.TextSourceTypeEnum.LDRS
        textsource = "LDRS News (UK) (https://ldrs.org.uk)"

      Case NewsSourceTextBase.TextSourceTypeEnum.Ftp, NewsSourceTextBase.TextSourceTypeEnum.Folder
        textsource = Configuration.FullTextPath

      ' These audio-style members of the text type enum set the audio description, and the audio
      ' Select below may then overwrite it.
      Case NewsSourceTextBase.TextSourceTypeEnum.AudioFtp, NewsSourceTextBase.TextSourceTypeEnum.AudioFolder
        audiosource = Configuration.FullAudioPath
    End Select


    ' Both audio source types describe themselves with the same full audio path.
    Select Case Configuration.AudioConfigurationType
      Case NewsSourceAudioBase.AudioSourceTypeEnum.FromStoryLinks
        audiosource = Configuration.FullAudioPath

      Case NewsSourceAudioBase.AudioSourceTypeEnum.AudioFiles
        audiosource = Configuration.FullAudioPath
    End Select

    TextSourceDescription = textsource

    AudioSourceDescription = audiosource

  End Sub

#Region "Check Update Timer"

  Private WithEvents _PeriodicTimer As System.Timers.Timer

#End Region

  ''' <summary>
  ''' CanExecuteCheckNow reads _CheckingInProgress. The CheckingInProgress setter raises
  ''' CanExecuteChanged so bound controls re-query it.
  ''' </summary>
  Private _CheckNowCommand As New Prism.Commands.DelegateCommand(AddressOf ExecuteCheckNowAsync, AddressOf CanExecuteCheckNow)

  Public ReadOnly Property CheckNowCommand As Prism.Commands.DelegateCommand
    Get
      Return _CheckNowCommand
    End Get
  End Property

  Private Function CanExecuteCheckNow() As Boolean
    Return Not _CheckingInProgress
  End Function

  Private _CheckingInProgress As Boolean


  Public Property CheckingInProgress As Boolean
    Get
      Return _CheckingInProgress
    End Get
    Private Set(value As Boolean)
      If Not _CheckingInProgress.Equals(value) Then
        _CheckingInProgress = value
        CheckNowCommand.RaiseCanExecuteChanged()
        NotifyPropertyChanged(NameOf(CheckingInProgress))
      End If
    End Set
  End Property

  Private Sub DeleteTempFiles()
    ' Walks backwards so that RemoveAt never shifts entries not yet visited.
    For Index As Integer = _TempFiles.Count - 1 To 0 Step -1
      If ___BRGeneral.CheckFileExists(_TempFiles(Index)) Then
        Try
          DFSDelete(_TempFiles(Index))

        Catch ex As Exception

        End Try
      End If

      ' Removal happens even if the file was missing or could not be deleted, so a failed delete
      ' is not retried.
      _TempFiles.RemoveAt(Index)
    Next
  End Sub

  ''' <summary>
  ''' Apply text overrides
  ''' </summary>
  ''' <param name="story"></param>
  Friend Sub DoTextOverrides(ByRef story As Stories.Story)

    If story Is Nothing Then Return

    ' In VB a Nothing string compares equal to "", so `> ""` is False for both Nothing and empty
    ' values and switches the override off. The default cut is applied only when the story's cut
    ' is Nothing, empty or whitespace.
    If Configuration.DefaultCut > "" AndAlso String.IsNullOrWhiteSpace(story.Cut) Then
      story.Cut = Configuration.DefaultCut
    End If

    If Configuration.ModStoryTitle.Prefix > "" Then
      ' The case-insensitive StartsWith keeps the prefix from being added twice when a story is
      ' processed again. Example: with prefix "LOCAL: ", the title "local: Fire" is left as it is
      ' and "Fire" becomes "LOCAL: Fire". A Nothing title becomes the prefix alone.
      If story.Title Is Nothing OrElse Not story.Title.StartsWith(Configuration.ModStoryTitle.Prefix, StringComparison.InvariantCultureIgnoreCase) Then
        story.Title = Configuration.ModStoryTitle.Prefix & story.Title
      End If
    End If

    If Configuration.ModAuthor.Prefix > "" Then
      ' The author prefix uses the same once-only, case-insensitive rule as the title prefix.
      If story.Author Is Nothing OrElse Not story.Author.StartsWith(Configuration.ModAuthor.Prefix, StringComparison.InvariantCultureIgnoreCase) Then
        story.Author = Configuration.ModAuthor.Prefix & story.Author
      End If
    End If

  End Sub


  Public Property CapturedStoryCount As Integer
  Public Property CapturedAudioCount As Integer


#Region "IDisposable Support"
  Private disposedValue As Boolean ' To detect redundant calls

#End Region

End Class
End Namespace
