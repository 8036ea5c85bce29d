' Saves and deletes news bulletins in the SQL Server tables Bulletins and BulletinItems, and logs
' each change to the edit history. WriteBulletinAsync inserts or updates the bulletin row,
' replaces all of its item rows and adds history entries, all inside one ReadCommitted transaction
' scope. A failure at any step therefore undoes the whole save. DeleteBulletinAsync removes the
' items and then the bulletin in one batch and logs the deletion, without a transaction scope.
' Both methods send every command through the Common6 retry helpers and report failures in a
' result object instead of throwing.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Bulletins
Imports GaldeLio.MyriadDatabaseCore6.News.Diaries
Imports GaldeLio.MyriadDatabaseCore6.News.Enums
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Links
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadDatabaseCore6.News.Varticles
Imports GaldeLio.MyriadMediaEngineCore6
Imports System.Data.SqlClient
Imports System.Transactions
Imports System.Text

Namespace LegacyMyriad4
    Partial Public Class MyriadNewsDatabase4
        Implements GaldeLio.MyriadDatabaseCore6.News.Database.INewsDatabase
        Implements INewsSr6
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Returns an IntegerResult that holds the bulletin's reference on success, or 0 and the
        ''' caught exception on failure.
        ''' </summary>
        Public Async Function WriteBulletinAsync(ByVal bulletin As GaldeLio.MyriadDatabaseCore6.News.Bulletins.Bulletin) As Task(Of GaldeLio.Common6.IntegerResult) Implements INewsDatabase.WriteBulletinAsync

            ' A null bulletin gives a failure result instead of throwing, so callers handle every
            ' error the same way.
            If bulletin Is Nothing Then Return New GaldeLio.Common6.IntegerResult(0, New ArgumentNullException(NameOf(bulletin)))

            ' Restored if the save fails, so a rolled-back insert leaves the bulletin unsaved.
            Dim originalReference = bulletin.Reference

            Try

                ' A Reference of zero or less marks an unsaved bulletin. For example, Reference 0
                ' takes the INSERT path, and Reference 42 updates row 42 and replaces its items.
                Dim isNew As Boolean = (bulletin.Reference <= 0)
                ' Every command below runs on a connection created inside this scope. If the code
                ' leaves the scope without reaching Complete, disposing the scope rolls the
                ' transaction back.
                Using Scope As System.Transactions.TransactionScope = GaldeLio.Common6.DatabaseMethods.CreateTransactionScope(Transactions.IsolationLevel.ReadCommitted)

                    Using cn As SqlConnection = Await GetNewDbConnectionAsync()

                        Dim T As String = ""
                        ' Stays 0 for new bulletins, but it is only compared with the category
                        ' when the bulletin is not new.
                        Dim oldCat As Integer
                        If Not isNew Then
                            ' Find whether the category had changed
                            Dim SelTextOld = "SELECT [Category] FROM [Bulletins] WHERE [Reference] = @Ref"
                            Using SelCmdOld As SqlCommand = New SqlCommand(SelTextOld, cn)
                                SelCmdOld.Parameters.AddWithValue("@Ref", bulletin.Reference)
                                oldCat = Await GaldeLio.Common6.DatabaseMethods.ExecuteScalarRetryAsync(SelCmdOld, 5, 250)
                            End Using
                        End If
                        If isNew Then
                            ' The trailing SELECT SCOPE_IDENTITY() in the same batch returns the
                            ' identity generated by this insert, so the scalar result is the new
                            ' Reference.
                            T = "INSERT INTO [Bulletins] (Category,Title,BulletinType,BulletinTime,
                                                    Created,LastModified,UsedCount,UsedHistory,
                                                    ImportAdverts,StationDatabase,PadList,RecordHDReference, 
                                                    MaxRecordingLength, PostRecordingTasks,PadPauses,Locked) 
                                                  VALUES (@Category,@Title,@BulletinType,@BulletinTime,
                                                    @Created,@LastModified,@UsedCount,@UsedHistory,
                                                    @ImportAdverts,@StationDatabase,@PadList,@RecordHDReference, 
                                                    @MaxRecordingLength, @PostRecordingTasks,@PadPauses,@Locked); SELECT SCOPE_IDENTITY();"
                        Else
                            ' Created is not in the SET list, so an update keeps the original
                            ' creation time even though @Created is still supplied.
                            T = "UPDATE [Bulletins] SET Category = @Category,
                            Title = @Title,
                            BulletinType = @BulletinType,
                            BulletinTime = @BulletinTime,
                            LastModified = @LastModified,
                            UsedCount = @UsedCount,
                            UsedHistory = @UsedHistory,
                            ImportAdverts = @ImportAdverts,
                            StationDatabase = @StationDatabase,
                            PadList = @PadList,
                            RecordHDReference = @RecordHDReference, 
                            MaxRecordingLength = @MaxRecordingLength,
                            PostRecordingTasks = @PostRecordingTasks,
                            PadPauses = @PadPauses,
                            Locked = @Locked
                            WHERE [Reference] = @Ref"
                        End If
                        Using Cmd As SqlCommand = New SqlCommand(T, cn)

                            With Cmd.Parameters
                                ' @Ref is added for both statements, and the INSERT text simply
                                ' does not use it.
                                .AddWithValue("@Ref", bulletin.Reference)
                                .AddWithValue("@Category", bulletin.Category)
                                .AddWithValue("@Title", bulletin.Title)
                                .AddWithValue("@BulletinType", bulletin.BulletinType)
                                .AddWithValue("@BulletinTime", bulletin.BulletinTime)
                                ' Created and LastModified get the same UTC instant. On an update,
                                ' only LastModified is written.
                                Dim N As Date = Now()
                                Dim UTC As Date = N.ToUniversalTime
                                .AddWithValue("@Created", UTC)
                                .AddWithValue("@LastModified", UTC)
                                .AddWithValue("@UsedCount", bulletin.UsedCount)
                                .AddWithValue("@UsedHistory", bulletin.UsedHistory)
                                ' ImportAdverts and StationDatabase are always written as NULL, on
                                ' inserts and on updates.
                                .AddWithValue("@ImportAdverts", DBNull.Value)
                                .AddWithValue("@StationDatabase", DBNull.Value)
                                .AddWithValue("@PadList", bulletin.PadList)
                                .AddWithValue("@RecordHDReference", bulletin.RecordingMediaId)
                                .AddWithValue("@MaxRecordingLength", bulletin.MaxRecordingLength)
                                .AddWithValue("@PostRecordingTasks", bulletin.PostRecordingTasks)
                                .AddWithValue("@PadPauses", bulletin.PadPauses)
                                .AddWithValue("@Locked", bulletin.IsLocked)

                            End With
                            If isNew Then
                                ' The scalar is the identity from SCOPE_IDENTITY. It is stored on
                                ' the bulletin so that the item inserts below and the returned
                                ' result use it.
                                Dim newRef = Await GaldeLio.Common6.DatabaseMethods.ExecuteScalarRetryAsync(Cmd, 5, 250)
                                bulletin.Reference = newRef
                            Else
                                Await GaldeLio.Common6.DatabaseMethods.ExecuteNonQueryRetryAsync(Cmd, 5, 250)
                            End If

                        End Using

                        ' Items are replaced as a whole: the old rows are deleted and every item
                        ' in the list is inserted again. Items removed in memory therefore
                        ' disappear from the table. A new bulletin has no rows to delete.
                        If Not isNew Then
                            ' Remove any existing BulletinItems with this Bulletin reference
                            Dim CommandText = "DELETE FROM [BulletinItems] WHERE [BulletinReference] = @Ref"
                            Using Cmd As SqlCommand = New SqlCommand(CommandText, cn)
                                Cmd.Parameters.AddWithValue("@Ref", bulletin.Reference)
                                Await GaldeLio.Common6.DatabaseMethods.ExecuteNonQueryRetryAsync(Cmd, 5, 250)
                            End Using
                        End If

                        ' Insert new BulletinItems for this Bulletin
                        For Each Item In bulletin.Items
                            ' Each item is inserted with its own command, keeping its Position as
                            ' given. An empty Items list leaves the bulletin with no item rows.
                            Dim CommandText = "INSERT INTO [BulletinItems] 
                                                            ([BulletinReference],[Position],[ItemReference],[ItemType],[ReferenceTime],[AudioDuration],[Locked],[BulletinAmends]) 
                                                    VALUES 
                                                            (@BulletinReference,@Position,@ItemReference,@ItemType,@ReferenceTime,@AudioDuration,@Locked,@BulletinAmends)"
                            Using Cmd As SqlCommand = New SqlCommand(CommandText, cn)
                                With Cmd.Parameters
                                    .AddWithValue("@BulletinReference", bulletin.Reference)
                                    .AddWithValue("@Position", Item.Position)
                                    .AddWithValue("@ItemReference", Item.Reference)
                                    .AddWithValue("@ItemType", Item.ItemType)
                                    .AddWithValue("@ReferenceTime", Item.ReferenceTime)
                                    .AddWithValue("@AudioDuration", Item.AudioDuration)
                                    .AddWithValue("@Locked", Item.IsLocked)
                                    ' A Nothing value becomes DBNull, so the column receives NULL.
                                    .AddWithValue("@BulletinAmends", If(Item.BulletinAmends, DBNull.Value))
                                End With
                                Await GaldeLio.Common6.DatabaseMethods.ExecuteNonQueryRetryAsync(Cmd, 5, 250)
                            End Using
                        Next

                        ' One timestamp is shared by the category-change entry and the saved
                        ' entry, so both record the same moment.
                        Dim UpdateTime As Date = Date.UtcNow

                        ' Test to see if the category has changed
                        If Not isNew AndAlso oldCat <> bulletin.Category Then
                            ' The description of the new category is looked up by wrapping
                            ' _BulletinCategories in a temporary Category container and searching
                            ' it with FindCategory.
                            Dim newCat As GaldeLio.MyriadDatabaseCore6.News.Database.Category = Nothing
                            Dim catContainer = New Category
                            catContainer.Categories.AddRange(Me._BulletinCategories)
                            Me.FindCategory(bulletin.Category, catContainer, newCat)
                            ' If FindCategory finds no match, newCat stays Nothing and the history
                            ' text uses the raw number. For example, moving from category 3 to an
                            ' unknown category 7 logs the text formatted with 7.
                            Await Me.AddToEditHistoryAsync(cn, GaldeLio.MyriadDatabaseCore6.News.Enums.NewsItemTypeEnum.Bulletin,
                                                           bulletin.Reference, UpdateTime, String.Format(My.Resources.NewsResources.BulletinMovedToCategoryValueText,
                                                                                                         If(newCat IsNot Nothing, newCat.Description, bulletin.Category)))
                        End If

                        ' A saved entry is written after every successful write, whether the
                        ' bulletin is new or existing.
                        Await Me.AddToEditHistoryAsync(cn, GaldeLio.MyriadDatabaseCore6.News.Enums.NewsItemTypeEnum.Bulletin,
                                                       bulletin.Reference, UpdateTime, My.Resources.NewsResources.BulletinSavedText)

                    End Using

                    ' Complete only marks the transaction for commit. The commit itself happens
                    ' when the scope is disposed, after the connection has already been disposed.
                    Scope.Complete()

                End Using

                ' For a new bulletin this is the generated identity, which also remains on the
                ' bulletin object.
                Return New GaldeLio.Common6.IntegerResult(bulletin.Reference)

            Catch ex As Exception
                ' Example: a new bulletin is given identity 57, then an item insert fails. The
                ' whole transaction rolls back, and Reference returns to 0, so the next save
                ' inserts it again.
                bulletin.Reference = originalReference
                Return New GaldeLio.Common6.IntegerResult(0, ex)
            End Try

        End Function

        ''' <summary>
        ''' Returns True on success, even when no row has the given reference. On failure it returns
        ''' the caught exception. There is no transaction scope here, so a failing history write can
        ''' follow a delete that has already run.
        ''' </summary>
        Public Async Function DeleteBulletinAsync(ByVal reference As Integer) As Task(Of GaldeLio.Common6.BooleanResult) Implements INewsDatabase.DeleteBulletinAsync

            Try

                Using cn As SqlConnection = Await GetNewDbConnectionAsync()

                    Dim sb As New Text.StringBuilder("")
                    sb.AppendLine("DELETE FROM [BulletinItems] WHERE [BulletinReference] = @Ref;")
                    ' Item rows are deleted before the bulletin row in the same batch, so no items
                    ' are left pointing at a removed bulletin.
                    sb.AppendLine("DELETE FROM [Bulletins] WHERE [Reference] = @Ref;")

                    Using cmd As SqlCommand = New SqlCommand(sb.ToString(), cn)
                        cmd.Parameters.AddWithValue("@Ref", reference)
                        Await GaldeLio.Common6.DatabaseMethods.ExecuteNonQueryRetryAsync(cmd, 5, 250)
                    End Using

                    ' The deletion is logged after the batch has run, whether or not any rows
                    ' matched the reference.
                    Await Me.AddToEditHistoryAsync(cn, GaldeLio.MyriadDatabaseCore6.News.Enums.NewsItemTypeEnum.Bulletin,
                                                   reference, Date.UtcNow, My.Resources.NewsResources.BulletinDeletedText)

                End Using

                Return New GaldeLio.Common6.BooleanResult(True)

            Catch ex As Exception
                Return New GaldeLio.Common6.BooleanResult(ex)
            End Try

        End Function

    End Class

End Namespace
