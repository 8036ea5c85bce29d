' Runs housekeeping, audio-archive and statistics jobs against the news SQL database. Bulletin
' housekeeping walks a category tree depth-first: it deletes each bulletin older than the
' category's kill period and raises HouseKeepingCategory progress and error events along the way.
' Audio archiving moves each story media item into a free slot in the archive range. It then
' repoints that story's StoryMedia row to the new ID and records the move in the edit history.
' Statistics gathering counts stories and reports how long the load took to the metrics tracker.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.ExtensionMethods
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Enums
Imports GaldeLio.MyriadDatabaseCore6.News.JsonModel
Imports GaldeLio.MyriadMediaEngineCore6.EnvelopesAndRanges
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Transactions
Imports System.Windows
Imports Microsoft.Win32

Imports Newtonsoft.Json
Imports GaldeLio.Common6.PlaceHolderText
Imports GaldeLio.Common6.SRT

Namespace Database

Partial Public Class NewsDatabase
    Implements System.ComponentModel.INotifyPropertyChanged, INewsDatabase

    ''' <summary>
    ''' Recurses into child categories after handling this one, so one call on a root category
    ''' covers the whole subtree; a null category ends that branch.
    ''' </summary>
    Private Async Function DoHouseKeepingBulletinCategoryAsync(category As Category) As Task
        If category Is Nothing Then Exit Function

        ' A KillHours of zero or less turns off bulletin purging for this category only; its
        ' children are still visited below.
        If category.KillHours > 0 Then
            RaiseEvent HouseKeepingCategory(Me, New HousekeepingEventArgs(NewsItemTypeEnum.Category, category.Reference, My.Resources.NewsResources.PurgingBulletinsText, Nothing))

            ' Only references are read here; each bulletin is removed through DeleteBulletinAsync,
            ' not by a bulk DELETE.
            Dim CommandText As String = "SELECT Reference FROM [Bulletins] WHERE [Category] = @Category AND (CreatedUtc < @BulletinExpiryUtc)"

            Try
                Using Connection As SqlConnection = Await GetNewDbConnectionAsync(),
                         Command As New SqlCommand(CommandText, Connection)

                    Command.Parameters.AddWithValue("@Category", category.Reference)
                    ' The cutoff is now minus KillHours in UTC: with KillHours 48 at 12:00 UTC,
                    ' bulletins created before 12:00 UTC two days earlier are selected, so
                    ' CreatedUtc must be stored in UTC for the comparison to hold.
                    Command.Parameters.AddWithValue("@BulletinExpiryUtc", DateTime.SpecifyKind(DateAdd(DateInterval.Hour, category.KillHours * -1, DateTime.UtcNow), Kind:=DateTimeKind.Utc))  ' This is all UTC!

                    Using Reader As SqlDataReader = Await DatabaseMethods.ExecuteReaderRetryAsync(Command, 5, 250)
                        Dim BulletinsDeleted As Integer
                        Do While Await Reader.ReadAsync

                            BulletinsDeleted += 1
                            ' Progress is raised on every tenth deletion, at counts 10, 20, 30 and
                            ' so on, so a run of 9 deletions raises only the opening event.
                            If BulletinsDeleted Mod 10 = 0 Then
                                RaiseEvent HouseKeepingCategory(Me, New HousekeepingEventArgs(NewsItemTypeEnum.Category, category.Reference, String.Format(My.Resources.NewsResources.PurgedValueBulletinsText, BulletinsDeleted), Nothing))
                            End If
                            ' SafeItem falls back to 0 when Reference can't be read, so a bad row
                            ' passes 0 to the delete call.
                            Await DeleteBulletinAsync(DatabaseMethods.SafeItem(Of Integer)(Reader, "Reference", 0))

                        Loop
                    End Using
                End Using
            Catch ex As Exception
                ' A failure partway through leaves the bulletins already deleted gone; the error
                ' event reuses the opening text and carries the exception.
                ___BRDebug.AppendException2(ex)

                RaiseEvent HouseKeepingCategory(Me, New HousekeepingEventArgs(NewsItemTypeEnum.Category, category.Reference, My.Resources.NewsResources.PurgingBulletinsText, ex))
            End Try
        End If

        If category.ArchiveHours > 0 Then
        End If

        ' Children are processed one at a time and awaited in order, even when this category's
        ' purge failed.
        For Each baseCategory As Category In category.Categories
            Await DoHouseKeepingBulletinCategoryAsync(baseCategory)
        Next

    End Function

#Region "IDatabase Interface Functions"
    ''' <summary>
    ''' Archives or moves audio items from one accessor to another
    ''' </summary>
    ''' <param name="storyReference">Just used for logic and debugging as well as any alerts that might be thrown back</param>
    ''' <param name="mediaIds">Either one or multiple but normally only one (not sure if it will work for multiples as is...)</param>
    ''' <param name="silentMode">auto moves that are part of a larger composite move from rundown/category to archive will wish to be Async/Silent</param>
    ''' <remarks></remarks>
    Public Async Function ArchiveAudioAsync(storyReference As Integer, mediaIds As List(Of Integer), silentMode As Boolean) As Task Implements INewsDatabase.ArchiveAudioAsync

        ' A null or empty list does nothing.
        If Not mediaIds Is Nothing AndAlso mediaIds.Any Then
            Dim EmptyOldMediaId As Integer
            Dim MovedOk As Boolean
            Dim ReportMessage As String
            Dim DebugMessage As String

            For Each OldMediaId As Integer In mediaIds
                ' Skips IDs of zero or less and IDs already inside the archive range, so an item
                ' is never moved from one archive slot to another.
                If OldMediaId > 0 AndAlso Not MyriadDatabaseCore6.MyriadMedia.IsMediaIdInRange(OldMediaId, DatabaseSettings.ArchiveAudioRangeStart, DatabaseSettings.ArchiveAudioRangeEnd) Then
                    ' just making extra sure we only archive audio items that aren't already in the archive 

                    EmptyOldMediaId = MyriadDatabase.Media.ReadFirstAvailableId(DatabaseSettings.ArchiveAudioRangeStart, silentMode)
                    ' A result of 0 or one past the range end means no free slot: with a range of
                    ' 1000 to 1999, a returned 2000 is rejected.
                    If EmptyOldMediaId = 0 OrElse EmptyOldMediaId > DatabaseSettings.ArchiveAudioRangeEnd Then
                        ' Silent mode logs the problem and moves to the next ID; interactive mode
                        ' shows a warning instead, and either way that ID is skipped.
                        If silentMode Then
                            DebugMessage = String.Format("Could not move Media Id {0} to {1} - no empty items in Archive Range {2} to {3}", OldMediaId, EmptyOldMediaId, ModGeneral.ToInvariantString(DatabaseSettings.ArchiveAudioRangeStart), ModGeneral.ToInvariantString(DatabaseSettings.ArchiveAudioRangeEnd))
                            ___BRDebug.Append2(DebugMode.Problems, DebugMessage)
                            Continue For
                        End If

                        MessageBox.Show(My.Resources.NewsResources.NoFreeMediaItemsInArchiveAudioRangeText, ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        Continue For
                    End If

                    ' OrElse short-circuits, so no confirmation dialog appears in silent mode;
                    ' answering No skips this ID.
                    If silentMode OrElse
                    MessageBox.Show(String.Format(My.Resources.NewsResources.MoveMediaToArchiveAudioPromptText, ModGeneral.ToInvariantString(OldMediaId), ModGeneral.ToInvariantString(EmptyOldMediaId)), ___BRGeneral.GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then

                        ' The media move happens before the StoryMedia update; when it fails, the
                        ' row is left alone so the story still points at the old ID.
                        MovedOk = Await MyriadDatabase.Media.MoveItemAsync(OldMediaId, EmptyOldMediaId, Nothing, silentMode)
                        ReportMessage = String.Format(My.Resources.NewsResources.StoryMediaArchivedFromToParenthesesText, OldMediaId, EmptyOldMediaId)  ' reporting errors required in English so can be translated at end-user convenience
                        If MovedOk Then
                            ' The history entry is filed under the old media ID.
                            Await AddToEditHistoryAsync(NewsItemTypeEnum.Media, OldMediaId, DateTime.UtcNow, ReportMessage)
                        Else
                            ___BRDebug.Append2(DebugMode.Problems, ReportMessage)
                            Continue For
                        End If

                        ' Matching on both story and old media ID limits the update to this
                        ' story's link.
                        Dim CommandText As String = "UPDATE [StoryMedia] SET [MediaId] = @NewMediaId WHERE [StoryReference] = @StoryRef AND [MediaId] = @OldMediaId"
                        Try
                            Using Connection As SqlConnection = Await GetNewDbConnectionAsync(),
                             Command As New SqlCommand(CommandText, Connection)

                                Command.Parameters.AddWithValue("@StoryRef", storyReference)
                                Command.Parameters.AddWithValue("@NewMediaId", EmptyOldMediaId)
                                Command.Parameters.AddWithValue("@OldMediaId", OldMediaId)

                                ' An exception here is logged below and the loop goes on; the
                                ' media has already been moved by then.
                                Await DatabaseMethods.ExecuteNonQueryRetryAsync(Command, 5, 250)

                            End Using
                            DebugMessage = String.Format("Update StoryMedia with new MediaId {0} from {1} for Story Reference {2}", ModGeneral.ToInvariantString(EmptyOldMediaId), ModGeneral.ToInvariantString(OldMediaId), ModGeneral.ToInvariantString(storyReference))
                            ___BRDebug.Append2(DebugMode.Problems, DebugMessage)

                        Catch ex As Exception
                            ___BRDebug.AppendException2(ex)
                        End Try
                    End If
                End If

            Next
        End If

    End Function

    ''' <summary>
    ''' Sends usage and statistics details to a server
    ''' </summary>
    Public Async Sub SendDatabaseStatisticsAsync(sharedProps As Dictionary(Of String, String), silentMode As Boolean) Implements INewsDatabase.SendDatabaseStatisticsAsync

        ' Returns immediately unless metrics have been initialised, so nothing is queried.
        If Not GaldeLio.Common6.Metrics.IsInitialized Then Exit Sub

        Dim Sw As Stopwatch = Stopwatch.StartNew

        ' A null argument is replaced with an empty dictionary, and valueProps is a separate copy,
        ' so changes to it leave the caller's dictionary untouched.
        If sharedProps Is Nothing Then sharedProps = New Dictionary(Of String, String)
        Dim valueProps As New Dictionary(Of String, String)(sharedProps)
        Try
            Dim storyCountResult As Object
            Dim monthlyData As Dictionary(Of String, Double)

            ' The connection is opened synchronously, although the query itself runs
            ' asynchronously.
            Using Connection As SqlConnection = GetNewDbConnection()

                monthlyData = New Dictionary(Of String, Double)

                ' This inner handler reports a failed count but lets the duration metric below
                ' still be tracked.
                Try
                    Using Command As SqlCommand = New SqlCommand("SELECT count([Reference]) FROM [Stories]", Connection)
                        storyCountResult = Await Command.ExecuteScalarAsync
                        ' The COUNT scalar is converted to Double to fit the dictionary's value
                        ' type.
                        monthlyData.Add("storyCount", CDbl(storyCountResult))
                    End Using
                Catch ex As Exception
                    ___BRDebug.ReportError(My.Resources.NewsResources.ReadingBasicDatabaseStoryStatisticsErrorText, ex, silentMode)

                End Try
            End Using

            ' The elapsed time covers opening the connection as well as running the query.
            MetricsWatcher.TrackMetric("StatisticsLoadDuration", Sw.ElapsedMilliseconds, Nothing)

        Catch ex As Exception
            ' This catches failures to open the connection; because the method is Async Sub,
            ' callers cannot await it or see its errors.
            ___BRDebug.ReportError(My.Resources.DatabaseResources.OpeningDatabaseToGatherStatisticsErrorText, ex, silentMode)
        End Try

    End Sub


#End Region

End Class

End Namespace
