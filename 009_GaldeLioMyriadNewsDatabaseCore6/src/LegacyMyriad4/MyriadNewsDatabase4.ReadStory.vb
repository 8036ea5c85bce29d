' Loads one story by its reference from the Stories table. Only when a row is found does it go on
' to fill the story's image attachments from StoryAttachments in Position order, then its media
' attachments and its words-per-minute setting, all over the same open connection. Any exception
' is logged and turned into a failed ObjectResult whose message includes the reference. A missing
' row instead yields a successful result holding Nothing.
Imports System.Data.SqlClient
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Stories

Namespace LegacyMyriad4
Partial Public Class MyriadNewsDatabase4
	Implements INewsDatabase, INewsSr6, System.ComponentModel.INotifyPropertyChanged

	''' <summary>
	''' An unknown reference is not treated as an error, so callers must check the returned object
	''' for Nothing as well as checking for failure.
	''' </summary>
	Public Async Function ReadStoryAsync(reference As Integer) As Task(Of ObjectResult(Of Story)) Implements INewsDatabase.ReadStoryAsync
		Dim ReturnStory As Story = Nothing
		Try
			Using NewDbConnection As SqlConnection = Await GetNewDbConnectionAsync()
				Using TempCommand As New SqlCommand("SELECT * FROM [Stories] WHERE [Reference] = @ID", NewDbConnection)
					TempCommand.Parameters.AddWithValue("@ID", reference)
					Using DReader As SqlDataReader = Await DatabaseMethods.ExecuteReaderRetryAsync(TempCommand, 5, 250)
						' Only the first matching row is read; any further rows with the same
						' reference are ignored.
						If Await DReader.ReadAsync Then
							ReturnStory = New Story
							With ReturnStory
								.Reference = DatabaseMethods.SafeItem(Of Integer)(DReader, "Reference", 0)
								' Each field passes a fallback value as the third argument; GUID,
								' Title, Author and ApprovedBy fall back to the values a new Story
								' already holds, so they keep those defaults.
								.GUID = DatabaseMethods.SafeItem(Of Guid)(DReader, "GUID", ReturnStory.GUID)
								' The column is read as an integer but the property takes a
								' string, so a missing value becomes "0".
								.SourceReference = CStr(DatabaseMethods.SafeItem(Of Integer)(DReader, "SourceReference", 0))
								.CreatedDateUtc = DatabaseMethods.SafeItem(Of DateTime)(DReader, "Created", DateTime.MinValue)
								.Category = DatabaseMethods.SafeItem(Of Integer)(DReader, "Category", 0)
								.Priority = DatabaseMethods.SafeItem(Of Integer)(DReader, "Priority", 0)
								.HasHighlightWords = DatabaseMethods.SafeItem(Of Boolean)(DReader, "HasHighlightWords", False)
								' Flags fall back to Approved rather than to zero.
								.Flags = DatabaseMethods.SafeItem(Of StoryInfo.StoryFlagsEnum)(DReader, "Flags", StoryInfo.StoryFlagsEnum.Approved)
								.Title = DatabaseMethods.SafeItem(Of String)(DReader, "Title", ReturnStory.Title)
								.Author = DatabaseMethods.SafeItem(Of String)(DReader, "Author", ReturnStory.Author)
								.ApprovedBy = DatabaseMethods.SafeItem(Of String)(DReader, "ApprovedBy", ReturnStory.ApprovedBy)
								.Used = DatabaseMethods.SafeItem(Of String)(DReader, "Used", "")
								.HyperLink = DatabaseMethods.SafeItem(Of String)(DReader, "Hyperlink", "")
								.Body = DatabaseMethods.SafeItem(Of String)(DReader, "Body", "")
								.BodyShort = DatabaseMethods.SafeItem(Of String)(DReader, "BodyShort", "")
								.WebTitle = DatabaseMethods.SafeItem(Of String)(DReader, "WebTitle", "")
								.WebSubTitle = DatabaseMethods.SafeItem(Of String)(DReader, "WebSubTitle", "")
								.WebBody = DatabaseMethods.SafeItem(Of String)(DReader, "WebBody", "")
								.WebBodyShort = DatabaseMethods.SafeItem(Of String)(DReader, "WebBodyShort", "")
								.DabBody = DatabaseMethods.SafeItem(Of String)(DReader, "DABBody", "")
								.OutCue = DatabaseMethods.SafeItem(Of String)(DReader, "OutCue", "")
								.Cut = DatabaseMethods.SafeItem(Of String)(DReader, "Cut", "")
								.OriginalAudioFile = DatabaseMethods.SafeItem(Of String)(DReader, "OriginalAudioFile", "")
								.ExternalReference = DatabaseMethods.SafeItem(Of String)(DReader, "ExternalReference", "")
								.Notes = DatabaseMethods.SafeItem(Of String)(DReader, "Notes", "")
								.LastModifiedDateUtc = DatabaseMethods.SafeItem(Of DateTime)(DReader, "LastModified", DateTime.MinValue)
								.StartDateUtc = DatabaseMethods.SafeItem(Of DateTime)(DReader, "StartDate", DateTime.MinValue)
								.EndDateUtc = DatabaseMethods.SafeItem(Of DateTime)(DReader, "EndDate", DateTime.MinValue)
								.DeleteDateUtc = DatabaseMethods.SafeItem(Of DateTime)(DReader, "KillDate", DateTime.MinValue)
							End With
						End If
					End Using
				End Using
				' The first reader has been disposed by this point, which matters because the next
				' command runs on the same connection, and SqlClient by default allows one open
				' reader per connection.
				If ReturnStory IsNot Nothing Then
					Using TempCommand As New SqlCommand("SELECT * FROM [StoryAttachments] WHERE [StoryReference] = @ID ORDER BY [Position]", NewDbConnection)
						TempCommand.Parameters.AddWithValue("@ID", reference)
						Using DReader As SqlDataReader = Await DatabaseMethods.ExecuteReaderRetryAsync(TempCommand, 5, 250)
							While Await DReader.ReadAsync
								' One filename is added per row, in Position order; no rows leaves
								' the story with no image attachments.
								ReturnStory.AddExistingAttachment(DatabaseMethods.SafeItem(Of String)(DReader, "ImageFilename", ""))
							End While
						End Using
					End Using
					' Uses the Reference read from the row, which the WHERE clause makes equal to
					' the requested reference unless the column was missing.
					ReturnStory.MediaAttachments = Await ReadStoryMediaAttachmentsAsync(NewDbConnection, ReturnStory.Reference)
					ReturnStory.WordsPerMinute = CSng(DatabaseSettings.ReadWordsPerMinute)
				End If
			End Using
		Catch ex As Exception
			___DortaNex.AppendException2(ex)
			' Any partly filled story is discarded; the caller receives Nothing with the formatted
			' error text.
			Return New ObjectResult(Of Story)(Nothing, String.Format(My.Resources.NewsResources.CouldNotReadStoryReferenceValueErrorText, reference, ex.Message))
		End Try
		' Reached on success, whether or not a row was found.
		Return New ObjectResult(Of Story)(ReturnStory)
	End Function

End Class
End Namespace
