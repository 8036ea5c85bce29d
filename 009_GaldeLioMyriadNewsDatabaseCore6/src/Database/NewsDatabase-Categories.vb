' Writes news category trees into the category table that belongs to a story, bulletin or
' destination category type. WriteCategoryAsync sends one SQL batch per category that updates or
' inserts the row. It records each written number in the caller's list, then recurses into the
' children on the same open connection. Parents are always written before their children, so a
' parent's newly assigned number can be stamped on each child before that child is saved.
Imports System.Data.SqlClient
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Enums

Namespace Database
    Partial Public Class NewsDatabase
        ''' <summary>
        ''' Write a category definition to the database
        ''' </summary>
        Private Async Function WriteCategoryAsync(conn As SqlConnection,
                                                  catType As CategoryTypeEnum,
                                                  cat As Category,
                                                  catIDs As List(Of Integer)) As Task(Of BooleanResult)
            __BRDebug.EnterMethod

            ' Any other category type is refused here, before any SQL is built, so only these
            ' three types ever reach the table-name lookup below.
            Select Case catType 'not using enum description as the enum may not contain description for all the types
                Case CategoryTypeEnum.Story,
                     CategoryTypeEnum.Bulletin,
                     CategoryTypeEnum.Destination

                Case Else
                    Return New BooleanResult(False, My.Resources.GeneralResources.InvalidCategoryTypeText)
            End Select

            Try
                ' The enum member's description supplies the table name that is put straight into
                ' the SQL text.
                Dim tableName = EnumDescription(catType)
                Dim strSql As String = ""

                ' One batch updates the row when ItemNumber exists and inserts it otherwise. A
                ' number of zero or less is first replaced by one above the highest in the table,
                ' and the batch then selects the number it wrote.
                strSql &= $"IF @ItemNumber <= 0 SELECT @ItemNumber = ISNULL(MAX([ItemNumber]), 0) + 1 FROM {tableName}; "
                strSql &= $"IF EXISTS(SELECT [ItemNumber] FROM {tableName} WHERE [ItemNumber] = @ItemNumber) "
                strSql &= $"UPDATE {tableName} SET ParentItemNumber = @ParentItemNumber,
                                                SortKey = @SortKey,
                                                Description = @Description,
                                                BackColour = @BackColour,
                                                ForeColour = @ForeColour,
                                                ArchiveHours = @ArchiveHours,
                                                KillHours = @KillHours,
                                                UserLong = @UserLong,
                                                WriteToScriptFile=@WriteToScriptFile,
                                                IconReference = @IconReference WHERE [ItemNumber] = @ItemNumber "
                strSql &= "ELSE "
                strSql &= $"INSERT INTO {tableName} 
                                            (ItemNumber,ParentItemNumber,   SortKey,  Description,  BackColour,  ForeColour,  KillHours,  ArchiveHours,  UserLong,  WriteToScriptFile, IconReference)
                                            VALUES 
                                            (@ItemNumber,@ParentItemNumber, @SortKey, @Description, @BackColour, @ForeColour, @KillHours, @ArchiveHours, @UserLong, @WriteToScriptFile, @IconReference);"
                strSql &= "SELECT @ItemNumber;"

                Using cmd As New SqlCommand(strSql, conn)
                    ' When Reference is zero or negative, the batch chooses the number itself. For
                    ' example, if the highest ItemNumber in the table is 7, the row is inserted as
                    ' 8.
                    cmd.Parameters.AddWithValue("@ItemNumber", cat.Reference)
                    cmd.Parameters.AddWithValue("@ParentItemNumber", cat.ParentReference)
                    cmd.Parameters.AddWithValue("@SortKey", cat.SortKey)
                    cmd.Parameters.AddWithValue("@Description", cat.Description)
                    cmd.Parameters.AddWithValue("@BackColour", cat.BackColour)
                    cmd.Parameters.AddWithValue("@ForeColour", cat.ForeColour)
                    cmd.Parameters.AddWithValue("@KillHours", cat.KillHours)
                    cmd.Parameters.AddWithValue("@ArchiveHours", cat.ArchiveHours)
                    cmd.Parameters.AddWithValue("@UserLong", cat.UserLong)
                    cmd.Parameters.AddWithValue("@WriteToScriptFile", cat.WriteToScriptFile)
                    ' A blank or whitespace-only icon reference is stored as NULL rather than as
                    ' an empty string.
                    If String.IsNullOrWhiteSpace(cat.IconReference) Then
                        cmd.Parameters.AddWithValue("@IconReference", DBNull.Value)
                    Else
                        cmd.Parameters.AddWithValue("@IconReference", cat.IconReference)
                    End If
                    ' A positive reference is already known, so the batch's final SELECT is
                    ' ignored. Otherwise the selected number is read back and written into
                    ' cat.Reference.
                    If cat.Reference > 0 Then
                        Await cmd.ExecuteNonQueryRetryAsync(5, 250)
                    Else
                        cat.Reference = CInt(Val(Await cmd.ExecuteScalarRetryAsync(5, 250)))
                    End If
                End Using

                ' The list is filled in pre-order (parent, then each child subtree), and only
                ' after that category's own row has been written.
                catIDs.Add(cat.Reference)

                'recursively write child categories
                For Each c In cat.Categories
                    ' This must happen before the recursive call, because a parent that was just
                    ' inserted only now has its real number.
                    c.ParentReference = cat.Reference
                    Dim childResult = Await WriteCategoryAsync(conn, catType, c, catIDs)
                    ' The first failing child stops the walk. Its remaining siblings are not
                    ' written, but rows already written stay in place.
                    If Not childResult.Success Then Return childResult
                Next

                Return New BooleanResult(True)
            Catch ex As Exception
                __BRDebug.AppendException(ex)
                ' Exceptions are logged and reported as a plain failure without message text,
                ' unlike the invalid-type result above.
                Return New BooleanResult(False)
            Finally
                __BRDebug.ExitMethod
            End Try
        End Function
    End Class
End Namespace
