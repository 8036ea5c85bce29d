' Saves a bulletin and its item list to the news database as one transaction and reports the
' outcome as an IntegerResult rather than throwing. A reference of zero or less inserts a new
' Bulletins row and adopts the generated identity; otherwise the existing row is updated and its
' BulletinItems rows are deleted before every current item is inserted again. Edit-history entries
' are written on the same connection: one for a category change on an existing bulletin, then one
' for every save. The scope is completed only after all of these steps succeed.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.News.Bulletins
Imports GaldeLio.MyriadDatabaseCore6.News.Items
Imports GaldeLio.MyriadDatabaseCore6.News.Database

Namespace Database

    Partial Public Class NewsDatabase

    Implements MyriadDatabaseCore6.News.Database.INewsDatabase

#Region "Bulletins"

#Region "Data Collecting"

#Region "Data Writing"

        ''' <summary>
        ''' Returns the bulletin's reference on success, or 0 with the exception on failure; on a
        ''' successful insert the passed bulletin's Reference is also overwritten with the new
        ''' identity.
        ''' </summary>
        Public Async Function WriteBulletinAsync(bulletin As GaldeLio.MyriadDatabaseCore6.News.Bulletins.Bulletin) As Task(Of IntegerResult) _
        Implements MyriadDatabaseCore6.News.Database.INewsDatabase.WriteBulletinAsync

            ' A null bulletin is reported as a failed result instead of raising an exception, and
            ' no database work is done.
            If bulletin Is Nothing Then
                Return New IntegerResult(0, New ArgumentNullException(NameOf(bulletin)))
            End If

            ' Kept so the catch block can undo the identity assigned during a failed insert,
            ' leaving the caller's object as it was.
            Dim originalReference = bulletin.Reference

            Try

                ' Any non-positive reference counts as unsaved, so both 0 and -1 take the INSERT
                ' path.
                Dim isNew = (bulletin.Reference <= 0)

                ' Because Complete is only reached at the end, an exception anywhere below leaves
                ' the scope uncompleted, and disposing it does not commit the bulletin, item or
                ' history writes.
                Using scope = Common6.DatabaseMethods.CreateTransactionScope(Transactions.IsolationLevel.ReadCommitted)

                    Using conn = Await Me.GetNewDbConnectionAsync()

                        Dim originalCat = 0

                        Dim sql As String = ""

                        If isNew = False Then

                            Using checkCmd As New SqlClient.SqlCommand("SELECT [Category] FROM [Bulletins] WHERE [Reference] = @Ref", conn)

                                checkCmd.Parameters.AddWithValue("@Ref", bulletin.Reference)
                                ' The stored category is read before the UPDATE overwrites it, so
                                ' it can be compared with the new value afterwards. For new
                                ' bulletins originalCat stays 0.
                                originalCat = CType(Await Common6.DatabaseMethods.ExecuteScalarRetryAsync(checkCmd, 5, 250), Integer)

                            End Using

                        End If

                        ' The INSERT batch ends with SELECT SCOPE_IDENTITY(), so running it as a
                        ' scalar returns the reference generated for this row.
                        If isNew = True Then

                            sql = "INSERT INTO [Bulletins] (Category,Title,BulletinType,BulletinTime,
                                                    CreatedUtc,LastModifiedUtc,UsedCount,UsedHistory,
                                                    ImportAdverts,StationDatabase,PadList,RecordMediaId, 
                                                    MaxRecordingLength, PostRecordingTasks,PadPauses,Locked) 
                                                  VALUES (@Category,@Title,@BulletinType,@BulletinTime,
                                                    @Created,@LastModified,@UsedCount,@UsedHistory,
                                                    @ImportAdverts,@StationDatabase,@PadList,@RecordMediaId, 
                                                    @MaxRecordingLength, @PostRecordingTasks,@PadPauses,@Locked); SELECT SCOPE_IDENTITY();"

                        Else

                            ' CreatedUtc is left out, so an update keeps the original creation
                            ' time and only LastModifiedUtc is refreshed.
                            sql = "UPDATE [Bulletins] SET Category = @Category,
                            Title = @Title,
                            BulletinType = @BulletinType,
                            BulletinTime = @BulletinTime,
                            LastModifiedUtc = @LastModified,
                            UsedCount = @UsedCount,
                            UsedHistory = @UsedHistory,
                            ImportAdverts = @ImportAdverts,
                            StationDatabase = @StationDatabase,
                            PadList = @PadList,
                            RecordMediaId = @RecordMediaId, 
                            MaxRecordingLength = @MaxRecordingLength,
                            PostRecordingTasks = @PostRecordingTasks,
                            PadPauses = @PadPauses,
                            Locked = @Locked
                            WHERE [Reference] = @Ref"

                        End If

                        Using cmd As New SqlClient.SqlCommand(sql, conn)

                            With cmd.Parameters

                                ' Both SQL variants share one parameter set; parameters a
                                ' statement does not reference, such as @Ref for the insert or
                                ' @Created for the update, are simply unused.
                                .AddWithValue("@Ref", bulletin.Reference)
                                .AddWithValue("@Category", bulletin.Category)
                                .AddWithValue("@Title", bulletin.Title)
                                .AddWithValue("@BulletinType", bulletin.BulletinType)
                                .AddWithValue("@BulletinTime", bulletin.BulletinTime)

                                ' A single timestamp feeds both @Created and @LastModified, so a
                                ' new row starts with identical creation and modification times.
                                Dim createdTime = Now().ToUniversalTime

                                .AddWithValue("@Created", createdTime)
                                .AddWithValue("@LastModified", createdTime)
                                .AddWithValue("@UsedCount", bulletin.UsedCount)
                                .AddWithValue("@UsedHistory", bulletin.UsedHistory)

                                'Removed 20140124
                                .AddWithValue("@ImportAdverts", DBNull.Value)
                                ' Both obsolete columns are always written as database NULL,
                                ' whatever the bulletin holds.
                                .AddWithValue("@StationDatabase", DBNull.Value)

                                .AddWithValue("@PadList", bulletin.PadList)
                                .AddWithValue("@RecordMediaId", bulletin.RecordingMediaId)
                                .AddWithValue("@MaxRecordingLength", bulletin.MaxRecordingLength)
                                .AddWithValue("@PostRecordingTasks", bulletin.PostRecordingTasks)
                                .AddWithValue("@PadPauses", bulletin.PadPauses)
                                .AddWithValue("@Locked", bulletin.IsLocked)

                            End With

                            If isNew = True Then

                                ' The scalar is the SCOPE_IDENTITY value, converted to Integer and
                                ' written back to the bulletin so the item rows and history below
                                ' use the new reference.
                                bulletin.Reference = CType(Await Common6.DatabaseMethods.ExecuteScalarRetryAsync(cmd, 5, 250), Integer)

                            Else

                                ' Updates go through the retrying non-query helper; the
                                ' affected-row count is not checked.
                                Await Common6.DatabaseMethods.ExecuteNonQueryRetryAsync(cmd, 5, 250)

                            End If

                        End Using

                        'Next delete any old items for insertion if not a new record

                        If isNew = False Then
                            ' may be a new item with a new reference

                            Using cmd As New SqlClient.SqlCommand("DELETE FROM [BulletinItems] WHERE [BulletinReference] = @Ref", conn)

                                ' All item rows of an existing bulletin are removed so the loop
                                ' below can rewrite the list exactly as it is now, including
                                ' removals and reordering.
                                cmd.Parameters.AddWithValue("@Ref", bulletin.Reference)
                                Await Common6.DatabaseMethods.ExecuteNonQueryRetryAsync(cmd, 5, 250)

                            End Using

                        End If

                        ' Each item becomes one BulletinItems row keyed by the bulletin reference
                        ' and its own Position; an empty Items list leaves the bulletin with no
                        ' rows.
                        For Each item In bulletin.Items

                            Using cmd As New SqlClient.SqlCommand("INSERT INTO [BulletinItems] 
                                                            ([BulletinReference],[Position],[ItemReference],[ItemType],[ReferenceTime],[AudioDuration],[Locked],[BulletinAmends]) 
                                                    VALUES 
                                                            (@BulletinReference,@Position,@ItemReference,@ItemType,@ReferenceTime,@AudioDuration,@Locked,@BulletinAmends)", conn)

                                With cmd.Parameters
                                    .AddWithValue("@BulletinReference", bulletin.Reference)

                                    .AddWithValue("@Position", item.Position)
                                    .AddWithValue("@ItemReference", item.Reference)
                                    .AddWithValue("@ItemType", item.ItemType)
                                    .AddWithValue("@ReferenceTime", item.ReferenceTime)
                                    .AddWithValue("@AudioDuration", item.AudioDuration)
                                    .AddWithValue("@Locked", item.IsLocked)

                                    ' A null BulletinAmends is swapped for DBNull.Value, because a
                                    ' parameter whose value is Nothing is not sent to SQL Server
                                    ' at all.
                                    .AddWithValue("@BulletinAmends", If(item.BulletinAmends, DBNull.Value))

                                End With

                                Await Common6.DatabaseMethods.ExecuteNonQueryRetryAsync(cmd, 5, 250)

                            End Using

                        Next

                        'If transfer has completed on a scheduled bulletin, this field is used to detect movement to "past" for 
                        'scheduling purposes

                        Dim origLastModifiedTime As Date = Date.UtcNow

                        If isNew = False Then

                            ' A category history entry is written only for an existing bulletin
                            ' whose category differs from the value read before the update.
                            If originalCat <> bulletin.Category Then

                                Dim result As Category = Nothing

                                Dim searchCats = New Category

                                ' A temporary root category holds the configured bulletin
                                ' categories so FindCategory can search them for the new category
                                ' number.
                                searchCats.Categories.AddRange(DatabaseSettings.BulletinCategories)

                                ' If no match is found, result stays Nothing and the message below
                                ' falls back to the raw category number.
                                Me.FindCategory(bulletin.Category, searchCats, result)

                                ' Both history entries for this save use the same UTC timestamp,
                                ' taken once just above.
                                Await AddToEditHistoryAsync(conn, MyriadDatabaseCore6.News.Enums.NewsItemTypeEnum.Bulletin, bulletin.Reference, origLastModifiedTime,
                                                String.Format(My.Resources.NewsResources.BulletinMovedToCategoryValueText, If(result IsNot Nothing, result.Description, bulletin.Category)))

                            End If

                        End If

                        ' Every successful pass, new or existing, records a saved entry after any
                        ' category entry.
                        Await Me.AddToEditHistoryAsync(conn, MyriadDatabaseCore6.News.Enums.NewsItemTypeEnum.Bulletin, bulletin.Reference, origLastModifiedTime,
                                                       My.Resources.NewsResources.BulletinSavedText)

                    End Using

                    ' Reached only when every write above finished without an exception; this is
                    ' what lets the transaction commit when the scope is disposed.
                    scope.Complete()

                End Using


                ' The result is built after the scope has been disposed, so it reflects the
                ' committed state.
                Return New IntegerResult(bulletin.Reference)

            Catch ex As Exception

                ' Restores the pre-call reference, so a rolled-back insert does not leave the
                ' bulletin holding an identity that no longer exists.
                bulletin.Reference = originalReference

                Return New IntegerResult(0, ex)

            End Try

        End Function


#End Region

#End Region


#End Region


    End Class

End Namespace
