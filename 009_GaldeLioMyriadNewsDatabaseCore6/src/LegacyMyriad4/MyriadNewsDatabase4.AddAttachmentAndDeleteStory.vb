' Adds image attachments to news stories and deletes stories with their related data. Adding an
' attachment writes the bytes into a StoryFiles folder under the news file location, prefixing the
' file name with the story reference, then inserts a StoryAttachments row and an edit-history
' entry. Deleting runs the database work inside a read-committed transaction scope: it optionally
' deletes linked media items, removes the story and its child rows in one batch and logs the
' deletion. It then removes the story's files from StoryFiles by the same reference prefix. Both
' methods report errors through their result objects rather than throwing.
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Xml.XPath
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Extensions
Imports GaldeLio.Common6.IniFileExtension
Imports GaldeLio.Common6.MiscFunctions
Imports GaldeLio.Common6.RegExPatterns
Imports GaldeLio.Multimedia6
Imports GaldeLio.Multimedia6.SerialisationClasses
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.LegacyMyriad4
Imports GaldeLio.MyriadDatabaseCore6.DbCoreShared
Imports GaldeLio.MyriadDatabaseCore6.DbEnums6
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Enums
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.Common6.CurrentUI
Imports GaldeLio.Common6.Enumerations
Imports HtmlAgilityPack
Imports System.Data.SqlTypes
Imports System.Transactions
Imports Newtonsoft.Json
Imports GaldeLio.MyriadDatabaseCore6.News

Namespace LegacyMyriad4
	Partial Public Class MyriadNewsDatabase4
		Implements INewsDatabase, INewsSr6, INotifyPropertyChanged

#Region "Stories"

#Region "Attachments"

		Public Async Function AddStoryImageAttachmentAsync(ByVal storyReference As Integer, ByVal filename As String, ByVal data As Byte()) As Task(Of StringResult) Implements INewsDatabase.AddStoryImageAttachmentAsync
			' Guard clauses return a failed result straight away, so no file is written and no row
			' is inserted for a bad reference, a blank filename or empty data.
			If storyReference <= 0 Then Return New StringResult(False, My.Resources.NewsResources.InvalidStoryReferenceErrorText)
			If String.IsNullOrWhiteSpace(filename) Then Return New StringResult(False, New ArgumentNullException("filename"))
			If data Is Nothing OrElse data.Length = 0 Then Return New StringResult("", New ArgumentException("data"))
			'read the file and add it to the database as an attachment
			'find the story files directory
			Dim currentDirectory As String = System.IO.Path.Combine(_FileLocations.News, "StoryFiles")
			Try
				' The folder is created on first use, so the write below cannot fail just because
				' StoryFiles is missing.
				If Not Directory.Exists(currentDirectory) Then Directory.CreateDirectory(currentDirectory)
				Dim fileRef As String = ToInvariantString(storyReference)
				Dim filenameOnly As String = Path.GetFileNameWithoutExtension(filename)
				Dim fileStringEntension As String = ""
				Dim extension As String = IO.Path.GetExtension(filename)
				' For reference 42 and "photo.jpg" the first candidate path is
				' StoryFiles\42-photo.jpg.
				Dim fullFilename As String = Path.Combine(currentDirectory, String.Format("{0}-{1}{2}", fileRef, filenameOnly, extension))
				Dim duplicateIterationCount As Integer
				' An existing file is never overwritten: a counter is inserted in brackets until a
				' free name is found, so the first clash tries 42-photo[1].jpg, then
				' 42-photo[2].jpg.
				Do While File.Exists(fullFilename)
					'iterate
					duplicateIterationCount += 1
					fileStringEntension = ToInvariantString(duplicateIterationCount)
					fullFilename = Path.Combine(currentDirectory, String.Format("{0}-{1}[{2}]{3}", fileRef, filenameOnly, fileStringEntension, extension))
				Loop
				File.WriteAllBytes(fullFilename, data)
				' The name stored in the database leaves out the reference prefix, so
				' 42-photo[1].jpg on disk is recorded as photo[1].jpg.
				If duplicateIterationCount = 0 Then
					filename = String.Format("{0}{1}", filenameOnly, extension)
				Else
					filename = String.Format("{0}[{1}]{2}", filenameOnly, fileStringEntension, extension)
				End If

				Using cn As Data.SqlClient.SqlConnection = Await GetNewDbConnectionAsync()
					Using cmd As New Data.SqlClient.SqlCommand _
						("INSERT INTO [StoryAttachments] ([StoryReference], [Position], [ImageFilename]) VALUES (@StoryRef, (SELECT ISNULL(MAX([Position])+1,1) FROM [StoryAttachments] WHERE [StoryReference] = @StoryRef), @ImageFilename)", cn)
						cmd.Parameters.AddWithValue("@StoryRef", storyReference)
						cmd.Parameters.AddWithValue("@ImageFilename", filename)
						Await DatabaseMethods.ExecuteNonQueryRetryAsync(cmd, 5, 250)
					End Using
					' The history entry reuses the same open connection and records the stored
					' name, including any bracketed counter.
					Await AddToEditHistoryAsync(cn, NewsItemTypeEnum.Story, storyReference, Date.UtcNow, String.Format(My.Resources.NewsResources.AddedAttachmentValueText, filename))
				End Using
				' On success the returned text is the stored name, which may differ from the
				' filename passed in if a clash was resolved.
				Return New StringResult(filename)
			Catch ex As Exception
				' Any IO or SQL exception becomes a failed result. A file already written stays on
				' disk if the insert fails.
				Return New StringResult(False, ex)
			End Try
		End Function

#End Region

#Region "Multimedia Files"

		''' <summary>
		''' Deletes the given Story and all associated data
		''' </summary>
		''' <param name="reference">The Story reference</param>
		Public Async Function DeleteStoryAsync(ByVal reference As Integer) As Task(Of BooleanResult) Implements INewsDatabase.DeleteStoryAsync
			EnterMethod2(DebugMode.Database, $"Reference: {reference}")
			If reference <= 0 Then
				ExitMethod2(DebugMode.Database, "Invalid Story reference")
				Return New BooleanResult(False, My.Resources.NewsResources.InvalidStoryReferenceErrorText)
			End If
			Try
				' Every command on this connection joins the ambient transaction, so the media,
				' row and history changes commit together or not at all.
				Using scope As TransactionScope = DatabaseMethods.CreateTransactionScope(System.Transactions.IsolationLevel.ReadCommitted)
					Using cn As Data.SqlClient.SqlConnection = Await GetNewDbConnectionAsync()
						'if deleting audio...
						If DatabaseSettings.DeleteStoryAudio Then
							'delete associated media items - Reason: 5.4.8.15 Story Audio not removed from database.
							Dim hdIDs As New List(Of Integer)
							' DISTINCT means that each media item referenced several times by the
							' story is deleted only once.
							Using cmd3 As New Data.SqlClient.SqlCommand("SELECT DISTINCT [HDReference] FROM [StoriesAudio] WHERE [StoryReference] = @StoryID", cn)
								cmd3.Parameters.AddWithValue("@StoryID", reference)
								Using reader As Data.SqlClient.SqlDataReader = Await DatabaseMethods.ExecuteReaderRetryAsync(cmd3, 5, 250)
									Do While Await reader.ReadAsync()
										'add the item to the list of items to be removed.
										hdIDs.Add(CInt(reader("HDReference")))
									Loop
								End Using
							End Using
							If hdIDs.Any Then
								For Each hdID As Integer In hdIDs
									Await MyriadDatabase.Media.DeleteItemAsync(hdID, Nothing, True)
								Next
							End If
						End If
						'note that it is possible to have the pieces of a story that have already been copied to air
						'delete all occurrences of the story - note that cascading deletes will automatically remove attachments and story audio references
						'The child tables are TaggedItems, StoryDestinations, StoriesAudio, StoryAttachments, Annotations
						'The child tables are dependent on the Story PK only, not on Copy PK

						Dim deleteCommands As New List(Of String) From {
							"DELETE FROM [Stories] WHERE [Reference] = @StoryID",
							"DELETE FROM [StoryAttachments] WHERE [StoryReference] = @StoryID",
							"DELETE FROM [StoriesAudio] WHERE [StoryReference] = @StoryID",
							"DELETE FROM [StoryDestinations] WHERE [StoryReference] = @StoryID",
							$"DELETE FROM [BulletinItems] WHERE [ItemType] = {Val(NewsItemTypeEnum.Story)} AND [ItemReference] = @StoryID"}

						' The delete statements are joined with spaces and sent as a single batch,
						' so one retry call covers every table.
						Using cmd As New Data.SqlClient.SqlCommand(String.Concat(Join(deleteCommands.ToArray, " "), ";"), cn)
							cmd.Parameters.AddWithValue("@StoryID", reference)
							Await DatabaseMethods.ExecuteNonQueryRetryAsync(cmd, 5, 250)
						End Using
						Dim historyResult = Await AddToEditHistoryAsync(cn, NewsItemTypeEnum.Story, reference, Date.UtcNow, My.Resources.NewsResources.StoryDeletedText)
						' Returning here leaves the scope without Complete being called, so
						' disposing it rolls back the deletes made above.
						If Not historyResult.Success Then Return New BooleanResult(False, String.Format(My.Resources.NewsResources.DeletingStoryErrorText, reference))
					End Using
					scope.Complete()
					Dim fileRoot As String = System.IO.Path.Combine(_FileLocations.News, "StoryFiles")
					' For reference 42 the pattern is "42-*.*". The hyphen stops it from matching
					' files of story 420, whose names start "420-".
					Dim pattern As String = ToInvariantString(reference) & "-*.*"
					' When the folder does not exist, an empty sequence is used, so no file is
					' deleted and no error arises.
					Dim files As IEnumerable(Of String) = If(Directory.Exists(fileRoot), Directory.EnumerateFiles(fileRoot, pattern), Enumerable.Empty(Of String)())
					If DbCoreShared.UseDFSCompatibility Then
						For Each item In files
							' Each file has its own handler, so one failed delete is logged and
							' the loop goes on. File errors never turn the result into a failure.
							Try
								DFSDelete(item)
							Catch ex As Exception
								AppendException2(ex)
							End Try
						Next
					Else
						For Each item In files
							Try
								File.Delete(item)
							Catch ex As Exception
								AppendException2(ex)
							End Try
						Next
					End If
				End Using
				Return New BooleanResult(True)
			Catch ex As Exception
				' Exceptions from the queries, the media deletion or the transaction are returned
				' as a failed result.
				Return New BooleanResult(ex)
			Finally
				' The exit trace runs on every path, including the early return after a failed
				' history entry.
				ExitMethod2(DebugMode.Database, "")
			End Try
		End Function

#End Region

#End Region

	End Class
End Namespace
