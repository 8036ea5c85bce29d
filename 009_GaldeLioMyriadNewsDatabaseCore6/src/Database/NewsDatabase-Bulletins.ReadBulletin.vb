' Loads one bulletin and its items from SQL Server through one connection. The first query maps
' the bulletin row to a Bulletin. If no row is found, it returns a result with no object and a
' not-found message. The second query reads the bulletin's items in Position order and appends
' each one. For story items it also fetches the story details with ReadStoryInfoAsync while the
' item reader is still open.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News.Bulletins
Imports System.Data.SqlClient
Imports GaldeLio.MyriadDatabaseCore6.News

Namespace Database
Partial Public Class NewsDatabase
	Implements MyriadDatabaseCore6.News.Database.INewsDatabase

	Public Async Function ReadBulletinAsync(reference As Integer) As Task(Of ObjectResult(Of Bulletin)) Implements News.Database.INewsDatabase.ReadBulletinAsync

		Dim rVal As ObjectResult(Of Bulletin)

		Using con As SqlConnection = Await GetNewDbConnectionAsync()

			Using scBulletin As New SqlCommand("SELECT * FROM [Bulletins] WHERE [Reference] = @Ref", con)

				scBulletin.Parameters.AddWithValue("@Ref", reference)

				Using dr As SqlDataReader = Await scBulletin.ExecuteReaderRetryAsync

					If Await dr.ReadAsync Then
						rVal = New ObjectResult(Of Bulletin)
						' Reference comes from the argument, not the row. RecordingMediaId runs
						' the column text through Val, so "0" or a missing value gives 0.
						Dim newBulletin As New Bulletin With {
							.Reference = reference,
							.Category = dr.SafeItem("Category", 0),
							.Title = dr.SafeItem("Title", vbNullString),
							.BulletinType = dr.SafeItem("BulletinType", CType(0, Bulletin.BulletinTypeEnum)),
							.BulletinTime = dr.SafeItem("BulletinTime", 0),
							.CreatedDateUtc = dr.SafeItem(Of DateTime)("CreatedUtc", DateTime.MinValue),
							.LastModifiedDateUtc = dr.SafeItem(Of DateTime)("LastModifiedUtc", DateTime.MinValue),
							.UsedCount = dr.SafeItem("UsedCount", 0),
							.UsedHistory = dr.SafeItem("UsedHistory", vbNullString),
							.MaxRecordingLength = dr.SafeItem("MaxRecordingLength", 0),
							.RecordingMediaId = Val(dr.SafeItem("RecordMediaId", "0")),
							.PadList = dr.SafeItem("PadList", vbNullString),
							.PostRecordingTasks = dr.SafeItem("PostRecordingTasks", vbNullString),
							.PadPauses = dr.SafeItem("PadPauses", 0),
							.IsLocked = dr.SafeItem("Locked", False)
						}

						rVal.Result = newBulletin
					Else
						' Returning here disposes the reader, command and connection, so the item
						' query never runs.
						Return New ObjectResult(Of Bulletin)(Nothing, My.Resources.NewsResources.BulletinNotFoundText)
					End If

				End Using

			End Using

			'Read Bulletin Items
			Using scItems As New SqlCommand("SELECT * FROM [BulletinItems] WHERE [BulletinReference] = @Ref ORDER BY [Position]", con)
				scItems.Parameters.AddWithValue("@Ref", reference)

				Using itemDr As SqlDataReader = Await scItems.ExecuteReaderRetryAsync

					' The query's ORDER BY [Position] means items are appended in ascending
					' position.
					Do While Await itemDr.ReadAsync
						Dim newBulletinItem = New BulletinItem With {
							.Position = itemDr.SafeItem("Position", 0),
							.ReferenceTime = itemDr.SafeItem("ReferenceTime", 0),
							.AudioDuration = itemDr.SafeItem("AudioDuration", 0),
							.ItemType = CType(itemDr.SafeItem("ItemType", 0), News.Enums.NewsItemTypeEnum),
							.IsLocked = itemDr.SafeItem("Locked", False),
							.BulletinAmends = itemDr.SafeItem("BulletinAmends", CStr(Nothing)),
							.Reference = itemDr.SafeItem("ItemReference", 0)
						}

						' The item is appended before its Item property is filled for story types.
						rVal.Result.AppendItem(newBulletinItem)

						' This switches on the raw column value, not the converted ItemType. The
						' UserMedia and Clock cases do nothing, so their Item is left unset.
						Select Case itemDr("ItemType")
							Case News.Enums.NewsItemTypeEnum.UserMedia

							Case News.Enums.NewsItemTypeEnum.StoryItem
								newBulletinItem.Item = Await ReadStoryInfoAsync(itemDr.SafeItem("ItemReference", 0), Guid.Empty)

							Case News.Enums.NewsItemTypeEnum.Clock

						End Select

					Loop
				End Using

			End Using

		End Using

		' rVal is always assigned here, because the not-found branch has already returned.
		Return rVal

	End Function

End Class
End Namespace
