' Moves a news story into the archive category and searches the edit-history log.
' ArchiveStoryAsync reads the story, relocates eligible audio attachments into the archive id
' range, writes the story back and then records an edit-history entry.
' SearchNewsStoriesEditHistoryAsync builds a parameterised SELECT from whichever filters are set
' and maps each row to an EditHistoryItem. Both methods catch exceptions and return them inside
' their result objects instead of throwing.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports GaldeLio.Common6
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadNewsDatabaseCore6.My.Resources
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadDatabaseCore6.News.Enums
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadMediaEngineCore6
Imports Newtonsoft.Json.Linq

Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports System.Transactions
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Media
Imports GaldeLio.MyriadDatabaseCore6.StaticData
Imports GaldeLio.MyriadMediaEngineCore6.SharedSpace

Namespace Database

	Partial Public Class NewsDatabase

		Implements INotifyPropertyChanged, INewsDatabase

#Region "News Stories Archive, Reinstate, Search, History etc"
		Public Async Function ArchiveStoryAsync(reference As Integer) As Task(Of BooleanResult) _
			Implements INewsDatabase.ArchiveStoryAsync
			___BRDebug.WriteLine("Reference: {0}", reference)
			' A non-positive reference is rejected before any database access.
			If reference <= 0 Then
				___BRDebug.WriteLine("Invalid Story reference")
				Return New BooleanResult(False, NewsResources.InvalidStoryReferenceErrorText)
			End If
			Try
				Dim readItem = Await ReadStoryAsync(reference)
				If readItem?.Result Is Nothing Then
					___BRDebug.WriteLine("Failed to read story from database")
					Return New BooleanResult(readItem)
				End If
				' An already archived story counts as success and returns before any audio move,
				' write or history entry, so repeat calls leave no duplicate history.
				If readItem.Result.Category = StoryCategoryEnum.Archive Then
					___BRDebug.WriteLine("Already in Archive Category")
					Return New BooleanResult(True)
				End If
				readItem.Result.Category = StoryCategoryEnum.Archive

				Dim myConnection = Await GetNewDbConnectionAsync()
				Using myConnection

					If readItem.Result?.MediaAttachments IsNot Nothing AndAlso
					   readItem.Result.MediaAttachments.Count > 0 Then
						For Each item In readItem.Result.MediaAttachments
							' An attachment is skipped unless CanAutoAlterAudio yields True; a
							' null check or null result is treated as False.
							If Not If(CanAutoAlterAudio(item.MediaId)?.Result, False) Then Continue For
							Dim newId As Integer = _MyriadDatabase.Media.ReadFirstAvailableId(_DatabaseSettings.ArchiveAudioRangeStart, True)
							' The archive range may have no free id, or a returned id may fall
							' outside start..end; that attachment then stays where it is and the
							' story is still archived.
							If Not IsInRange(newId, _DatabaseSettings.ArchiveAudioRangeStart, _DatabaseSettings.ArchiveAudioRangeEnd) Then
								Continue For
							End If
							Dim moveResult = Await _MyriadDatabase.Media.MoveItemAsync(item.MediaId, newId, Nothing, True)
							' MediaId changes only after a successful move, so the story written
							' next points at where the audio actually is.
							If moveResult Then item.MediaId = newId
						Next
					End If

					' The write happens after the moves so the new media ids are saved with the
					' Archive category; a returned value of 0 is treated as a failed write.
					Dim writeItem = Await WriteStoryAsync(readItem.Result, False)
					If writeItem.Result = 0 Then
						___BRDebug.WriteLine("Failed to move story's audio")
						Return New BooleanResult(writeItem)
					End If

					' The history entry is added only once the write has succeeded.
					Await AddToEditHistoryAsync(NewsItemTypeEnum.Story,
												reference,
												DateTime.UtcNow,
												NewsResources.StoryArchivedText)

				End Using

				Return New BooleanResult(True)
			Catch ex As Exception
				Return New BooleanResult(ex)
			Finally
				___BRDebug.WriteLine()
			End Try
		End Function

		Public Async Function SearchNewsStoriesEditHistoryAsync(params As SearchNewsEditHistoryParams) As Task(Of ObjectResult(Of List(Of EditHistoryItem))) Implements INewsDatabase.SearchNewsStoriesEditHistoryAsync
			Try
				If params Is Nothing Then Return New ObjectResult(Of List(Of EditHistoryItem))(Nothing, GeneralResources.NoParametersSpecifiedErrorText)
				Dim retVal As New List(Of EditHistoryItem)
				Dim myConnection = Await GetNewDbConnectionAsync()
				Using myConnection
					Using myCommand = New SqlCommand
						myCommand.Connection = myConnection
						myCommand.CommandText = "SELECT "
						' TOP is added only for a positive MaxResults; zero or a negative value
						' returns every matching row.
						If params.MaxResults > 0 Then
							myCommand.CommandText &= String.Format(" TOP {0}", params.MaxResults.ToInvariantString)
						End If
						' The LEFT JOIN keeps history rows whose ItemReference matches no story;
						' their Title comes back null.
						myCommand.CommandText &= " [EditHistory].*, [Stories].[Title] AS TITLE FROM [EditHistory] LEFT JOIN [Stories] ON [EditHistory].ItemReference = [Stories].[Reference] "
						' The list is created only when a filter first touches Value, so
						' IsValueCreated shows whether any WHERE clause is needed.
						Dim args As New Lazy(Of List(Of String))
						If params.ItemType IsNot Nothing Then
							args.Value.Add("([EditHistory].[ItemType] = @ItemType)")
							myCommand.Parameters.AddWithValue("@ItemType", params.ItemType.Value)
						End If
						If Not String.IsNullOrWhiteSpace(params.LoginName) Then
							args.Value.Add("([LoginName] = @LoginName)")
							myCommand.Parameters.AddWithValue("@LoginName", params.LoginName)
						End If
						If Not String.IsNullOrWhiteSpace(params.LocationName) Then
							args.Value.Add("([ComputerName] = @ComputerName)")
							myCommand.Parameters.AddWithValue("@ComputerName", params.LocationName)
						End If
						If Not String.IsNullOrWhiteSpace(params.Notes) Then
							args.Value.Add("([Notes] LIKE @Notes)")
							' Notes match as a substring; for example, "fire" is sent as "%fire%".
							myCommand.Parameters.AddWithValue("@Notes", $"%{params.Notes}%")
						End If
						' With both dates the range is inclusive at both ends; with only one date
						' the filter is open-ended on the other side.
						If params.StartDateUtc IsNot Nothing AndAlso params.EndDateUtc IsNot Nothing Then
							args.Value.Add("([ActionDateUtc] BETWEEN @StartDate AND @EndDate)")
							myCommand.Parameters.AddWithValue("@StartDate", params.StartDateUtc.Value)
							myCommand.Parameters.AddWithValue("@EndDate", params.EndDateUtc.Value)
						ElseIf params.StartDateUtc IsNot Nothing Then
							args.Value.Add("([ActionDateUtc] >= @StartDate)")
							myCommand.Parameters.AddWithValue("@StartDate", params.StartDateUtc.Value)
						ElseIf params.EndDateUtc IsNot Nothing Then
							args.Value.Add("([ActionDateUtc] <= @EndDate)")
							myCommand.Parameters.AddWithValue("@EndDate", params.EndDateUtc.Value)
						End If
						If args.IsValueCreated Then
							myCommand.CommandText &= String.Format(" WHERE {0}", Join(args.Value.ToArray(), " AND "))
						End If
						' Rows are sorted by action time, oldest first, and TOP keeps the earliest
						' MaxResults rows.
						myCommand.CommandText &= " ORDER BY [ActionDateUtc]"
						Using myReader = Await DatabaseMethods.ExecuteReaderRetryAsync(myCommand, 5, 250)
							Do While Await myReader.ReadAsync()
								Dim retvalItem As New EditHistoryItem
								retvalItem.TimestampUtc = CDate(DatabaseMethods.SafeItem(myReader, "ActionDateUtc"))
								' Stored times are treated as UTC and are converted to local time
								' for display.
								If retvalItem.TimestampUtc IsNot Nothing Then retvalItem.TimestampUtc = retvalItem.TimestampUtc.Value.ToLocalTime()
								retvalItem.LocationName = CStr(DatabaseMethods.SafeItem(myReader, "ComputerName"))
								retvalItem.LoginName = CStr(DatabaseMethods.SafeItem(myReader, "LoginName"))
								retvalItem.ItemType = CType(CInt(DatabaseMethods.SafeItem(myReader, "ItemType")), NewsItemTypeEnum)
								retvalItem.ItemTitle = CStr(DatabaseMethods.SafeItem(myReader, "Title"))
								retvalItem.Notes = CStr(DatabaseMethods.SafeItem(myReader, "Notes"))
								retVal.Add(retvalItem)
							Loop
						End Using
					End Using
				End Using
				Return New ObjectResult(Of List(Of EditHistoryItem))(retVal)
			Catch ex As Exception
				' The exception is logged, and its message and the exception itself are returned
				' with a Nothing list.
				___BRDebug.AppendException(ex)
				Return New ObjectResult(Of List(Of EditHistoryItem))(Nothing, ex.Message, ex)
			End Try
		End Function

#End Region


	End Class

End Namespace
