' Purges old news data through DoHouseKeepingAsync, which gates itself on the clock and a busy
' flag, then runs the edit-history purge followed by per-category passes for story and bulletin
' categories. Progress and failures are reported through the HouseKeepingStarted,
' HouseKeepingCategory and HouseKeepingFinished events. The fields _IsHousekeeping and
' _LastHousekeepingUtc are shared state that keep runs from overlapping and limit them to roughly
' one per UTC hour.
Imports System.Data.SqlClient
Imports GaldeLio.Common6.DatabaseMethods
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Enums
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadNewsDatabaseCore6.My.Resources

Namespace Database

    Partial Public Class NewsDatabase
        Implements INewsDatabase


#Region "-- House Keeping -----------------------------------------------"

        ''' <summary>
        ''' Returns without work while a run is in progress, when the last completed run fell on the
        ''' same day-of-month at an hour not earlier than now, or outside minutes 11 to 49. For
        ''' example, with a last run at 14:20, a call at 14:35 exits, one at 15:05 exits on the
        ''' minute check, and one at 15:12 proceeds.
        ''' </summary>
        Public Async Function DoHouseKeepingAsync(ByVal silentMode As Boolean) As Task Implements INewsDatabase.DoHouseKeepingAsync

            If (_IsHousekeeping = True) Then Exit Function
            If (_LastHousekeepingUtc.HasValue = True) Then
                If (_LastHousekeepingUtc.Value.Day = Date.UtcNow.Day) Then
                    If (_LastHousekeepingUtc.Value.TimeOfDay.Hours >= Date.UtcNow.TimeOfDay.Hours) Then Exit Function
                End If
            End If

            If (Date.UtcNow.TimeOfDay.Minutes <= 10) Then Exit Function
            If (Date.UtcNow.TimeOfDay.Minutes >= 50) Then Exit Function

            ' The flag is cleared in Finally, so an exception from a category pass still releases
            ' it; _LastHousekeepingUtc then stays unchanged, and the next call may run again
            ' within the same hour.
            _IsHousekeeping = True
            Try
                RaiseEvent HouseKeepingStarted(Me, EventArgs.Empty)

                Await DoHouseKeepingEditHistoryAsync

                For Each item As Category In DatabaseSettings.StoryCategories
                    Await DoHouseKeepingCategoryAsync(item, silentMode)
                Next
                For Each item As Category In DatabaseSettings.BulletinCategories
                    Await DoHouseKeepingBulletinCategoryAsync(item)
                Next

                RaiseEvent HouseKeepingFinished(Me, EventArgs.Empty)
                _LastHousekeepingUtc = Date.UtcNow
            Finally
                _IsHousekeeping = False
            End Try

        End Function

        ''' <summary>
        ''' Deletes edit-history rows over a year old whose Reference matches no story, first for
        ''' story edits and then for bulletin edits, using one connection per pass.
        ''' </summary>
        Private Async Function DoHouseKeepingEditHistoryAsync() As Task

            Dim numRows As Integer
            Dim rowsDeleted As Integer
            RaiseEvent HouseKeepingCategory(Me, New HousekeepingEventArgs(NewsItemTypeEnum.EditHistory, 0, NewsResources.PurgingStoryEditHistoryText, Nothing))

            Dim sql As String
            ' The LEFT JOIN with s.Reference IS NULL keeps only orphaned rows, and TOP (50000)
            ' caps each delete statement.
            sql = "DELETE TOP (50000) e FROM EditHistory e LEFT OUTER JOIN"
            sql &= " Stories s ON e.Reference = s.Reference"
            sql &= " WHERE (e.ItemType = @ItemType) And (e.ActionDateUtc <= DATEADD(yy, -1, GETUTCDATE()))"
            sql &= " AND s.Reference IS NULL"

            Try

                Using dbConnection As SqlConnection = Await GetNewDbConnectionAsync()
                    ' Repeats until a batch removes nothing. With 120,000 qualifying rows, the
                    ' batches delete 50,000, 50,000 and 20,000, reporting running totals of
                    ' 50,000, 100,000 and 120,000, and a fourth batch returns 0 to end the loop.
                    Do
                        Using dbCommand As New SqlCommand(sql, dbConnection)
                            dbCommand.Parameters.AddWithValue("@ItemType", CInt(NewsItemTypeEnum.EditHistory))
                            numRows = Await ExecuteNonQueryRetryAsync(dbCommand, 5, 250)
                        End Using
                        If (numRows > 0) Then
                            rowsDeleted += numRows
                            RaiseEvent HouseKeepingCategory(Me, New HousekeepingEventArgs(NewsItemTypeEnum.EditHistory, 0, String.Format(NewsResources.PurgingEditHistoryValueItemsText, rowsDeleted), Nothing))
                        Else
                            Exit Do
                        End If
                    Loop
                End Using

            Catch ex As Exception
                ' A failure is logged and reported through the event with its exception rather
                ' than rethrown, so the bulletin pass below still runs.
                ___BRDebug.AppendException2(ex)
                RaiseEvent HouseKeepingCategory(Me, New HousekeepingEventArgs(NewsItemTypeEnum.EditHistory, 0, NewsResources.PurgingEditHistoryText, ex))
            End Try

            ' The counter is reset so bulletin progress totals start from zero; the same SQL is
            ' reused with only @ItemType changed.
            rowsDeleted = 0
            RaiseEvent HouseKeepingCategory(Me, New HousekeepingEventArgs(NewsItemTypeEnum.EditHistory, 0, NewsResources.PurgingBulletinEditHistoryText, Nothing))

            Try

                Using dbConnection As SqlConnection = Await GetNewDbConnectionAsync()
                    Do
                        Using dbCommand As New SqlCommand(sql, dbConnection)
                            dbCommand.Parameters.AddWithValue("@ItemType", CInt(NewsItemTypeEnum.BulletinEditHistory))
                            numRows = Await ExecuteNonQueryRetryAsync(dbCommand, 5, 250)
                        End Using
                        If (numRows > 0) Then
                            rowsDeleted += numRows
                            RaiseEvent HouseKeepingCategory(Me, New HousekeepingEventArgs(NewsItemTypeEnum.BulletinEditHistory, 0, String.Format(NewsResources.PurgingBulletinEditHistoryValueItemsText, rowsDeleted), Nothing))
                        Else
                            Exit Do
                        End If
                    Loop
                End Using

            Catch ex As Exception
                ___BRDebug.AppendException2(ex)
                RaiseEvent HouseKeepingCategory(Me, New HousekeepingEventArgs(NewsItemTypeEnum.BulletinEditHistory, 0, NewsResources.PurgingBulletinEditHistoryText, ex))
            End Try

        End Function


#End Region

    End Class

End Namespace
