' Runs periodic housekeeping over a news category tree. For a category it first deletes stories
' whose kill time has passed, then moves stories past their archive time into the Archive
' category, then repeats both passes for each subcategory. Each pass opens its own connection,
' streams matching story references through a retrying reader, and acts on them one at a time.
' Progress and errors reach listeners through the HouseKeepingCategory event.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadMediaEngineCore6
Imports System.Runtime.CompilerServices

Namespace Database

    Partial Public Class NewsDatabase
        Implements INewsDatabase, INotifyPropertyChanged


#Region "Private Methods"


        ''' <summary>
        ''' A Nothing category is skipped silently. silentMode is only forwarded to
        ''' MoveItemToCategoryAsync in the archive pass. A KillHours or ArchiveHours of zero or less
        ''' disables that pass.
        ''' </summary>
        Private Async Function DoHouseKeepingCategoryAsync(category As Category, silentMode As Boolean) As Task
            If category IsNot Nothing Then

                ' Process kill hours
                If (category.KillHours > 0) Then

                    Dim sSQL As String
                    sSQL = "SELECT Reference from [Stories] "
                    sSQL &= " WHERE [Category]=" & ToInvariantString(category.Reference)
                    sSQL &= " AND ("
                    sSQL &= " ((KillDateUtc IS NOT NULL) AND (KillDateUtc < @UtcNow)) OR (CreateDateUtc < @CategoryKillDateUtc)" ' Non-archived story with kill date in past in Category OR category kill hours have been altered and now next kill date is in past
                    sSQL &= " )"

                    ' Errors in the kill pass are reported but not rethrown so the archive pass and subcategories
                    ' still run. The archive pass has no such guard, so an error there skips the
                    ' subcategories.
                    Try
                        Using myConnection As SqlConnection = Await GetNewDbConnectionAsync()
                            Using myCommand As New SqlCommand(sSQL, myConnection)

                                ' Populate parameter
                                myCommand.Parameters.AddWithValue("@CategoryKillDateUtc", DateTime.SpecifyKind(DateAdd(DateInterval.Hour, category.KillHours * -1, DateTime.UtcNow), DateTimeKind.Utc))
                                ' The cutoff above is the current UTC time minus KillHours. With
                                ' KillHours 24 and a run at 10:00 UTC, a story in this category
                                ' matches if it was created before 10:00 the previous day, or if
                                ' its own KillDateUtc is already past. @UtcNow is read separately,
                                ' so the two instants can differ by a few ticks.
                                myCommand.Parameters.AddWithValue("@UtcNow", DateTime.UtcNow)

                                Using myReader As SqlDataReader = Await myCommand.ExecuteReaderRetryAsync(5, 250)
                                    Dim lngChecked As Integer = 0

                                    Do While Await myReader.ReadAsync
                                        ' Each reference is deleted while the reader is still open
                                        ' on this pass's connection, with 0 as SafeItem's fallback
                                        ' reference.
                                        Await Me.DeleteStoryAsync(SafeItem(Of Integer)(myReader, "Reference", 0))

                                        ' Report progress on every 10 items
                                        lngChecked += 1
                                        ' Reports fire only at multiples of 10. A run that deletes
                                        ' 23 stories reports 10 and 20, and the last 3 are not
                                        ' announced.
                                        If (lngChecked Mod 10 = 0) Then
                                            RaiseEvent HouseKeepingCategory(Me, New HousekeepingEventArgs(Enums.NewsItemTypeEnum.Story, category.Reference, String.Format(My.Resources.NewsResources.PurgedValueExpiredStoriesText, lngChecked), Nothing))
                                        End If
                                    Loop

                                End Using
                            End Using
                        End Using

                    Catch ex As Exception
                        'Report and resume next
                        ___BRDebug.AppendException2(ex)
                        ' The exception is attached to the event so listeners can inspect it.
                        ' Stories deleted before the failure stay deleted.
                        RaiseEvent HouseKeepingCategory(Me, New HousekeepingEventArgs(Enums.NewsItemTypeEnum.Story, category.Reference, ex.Message, ex))
                    End Try

                End If 'category.KillHours > 0 

                ' Process archive
                If (category.ArchiveHours > 0) Then

                    ' This counter is separate from the kill pass count. Unlike the kill pass,
                    ' this pass announces its start with the category description before it
                    ' queries.
                    Dim lngChecked As Integer = 0
                    RaiseEvent HouseKeepingCategory(Me, New HousekeepingEventArgs(Enums.NewsItemTypeEnum.Story, category.Reference, String.Format(My.Resources.NewsResources.ArchivingStoriesInValueText, category.Description), Nothing))

                    Dim sSQL As String
                    sSQL = "SELECT Reference FROM [Stories] "
                    sSQL &= " WHERE [Category]=" & ToInvariantString(category.Reference)
                    sSQL &= " AND ("
                    sSQL &= " ((EndDateUtc IS NOT NULL) AND (EndDateUtc < @UtcNow)) OR (CreateDateUtc < @CategoryArchiveDateUtc)" ' Non-archived story with archive date in past in Category OR category archive hours have been altered and now next archive date is in past
                    sSQL &= " )"

                    Using myConnection As SqlConnection = Await GetNewDbConnectionAsync()
                        Using myCommand As New SqlCommand(sSQL, myConnection)

                            ' Populate parameter
                            myCommand.Parameters.AddWithValue("@CategoryArchiveDateUtc", DateTime.SpecifyKind(DateAdd(DateInterval.Hour, category.ArchiveHours * -1, DateTime.UtcNow), DateTimeKind.Utc))
                            ' With ArchiveHours 72 and a run at noon UTC, stories created before
                            ' noon three days earlier are archived, as are any whose EndDateUtc is
                            ' already past.
                            myCommand.Parameters.AddWithValue("@UtcNow", DateTime.UtcNow)

                            Using myReader As SqlDataReader = Await myCommand.ExecuteReaderRetryAsync(5, 250)
                                Do While Await myReader.ReadAsync
                                    ' Each matching story is re-filed under the Archive category
                                    ' rather than deleted.
                                    Await MoveItemToCategoryAsync(Enums.NewsItemTypeEnum.Story, SafeItem(Of Integer)(myReader, "Reference", 0), Enums.StoryCategoryEnum.Archive, silentMode)

                                    ' Report progress on every 10 items
                                    lngChecked += 1
                                    If (lngChecked Mod 10 = 0) Then
                                        RaiseEvent HouseKeepingCategory(Me, New HousekeepingEventArgs(Enums.NewsItemTypeEnum.Story, category.Reference, String.Format(My.Resources.NewsResources.ArchivedValueStoriesText, lngChecked), Nothing))
                                    End If
                                Loop
                            End Using
                        End Using
                    End Using

                End If

                ' Children are handled depth first, one at a time, after both passes for the
                ' parent. An exception from a child's archive pass propagates back through every
                ' level, so the remaining siblings at each level are skipped too.
                For Each cat In category.Categories
                    Await DoHouseKeepingCategoryAsync(cat, silentMode)
                Next

            End If

        End Function

#End Region


    End Class

End Namespace
