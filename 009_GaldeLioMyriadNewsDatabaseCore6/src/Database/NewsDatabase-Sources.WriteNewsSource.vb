' Persists news source records to the SQL Server tables Sources and SourceInfo.
' WriteNewsSourceAsync saves the source's XML configuration to its file, opens a connection and
' passes it to WriteNewsSourceInternalAsync. That method updates the Sources row matching the
' source's Reference, inserts a new row when none matched, and then writes the RSS feed list for
' RSS-type sources. WriteNewsSourceLastCheckedAsync records polling progress separately: it
' updates SourceInfo and then Sources on one shared connection. The two public methods report
' errors through ReportError, honouring silentMode, instead of letting them propagate.
Imports System.Data.SqlClient
Imports GaldeLio.Common6.DatabaseMethods
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadNewsDatabaseCore6.Capture
Imports GaldeLio.MyriadNewsDatabaseCore6.Sources

Namespace Database
Partial Public Class NewsDatabase
    Implements INewsDatabase


    ''' <summary>
    ''' Write new SOurce information to the database.
    ''' </summary>
    ''' <param name="source">The NewsSource to Write.</param>
    ''' <param name="silentMode">A value that indicates whether to run in silent mode.</param>
    Public Async Function WriteNewsSourceLastCheckedAsync(source As NewsSource, lastRetrievedDateUtc As Date?, lastStoryReference As Integer?, lastStoryGuid As Guid?, silentMode As Boolean) As Task Implements INewsDatabase.WriteNewsSourceLastCheckedAsync

        ' A null source returns quietly with no logging, because this check runs before the debug
        ' entry call and the Try/Finally.
        If source Is Nothing Then
            Exit Function
        End If

        ___BRDebug.EnterMethod2(DebugMode.Verbose, "", "WriteNewsSourceLastCheckedAsync", "D:\Developer\Repos\MyriadPlayout6\MyriadNewsDatabaseCore6\News\NewsDatabase-Sources.vb", 193)
        Try
            Using cn = Await GetNewDbConnectionAsync()
                Using cm As New SqlCommand

                    cm.Connection = cn
                    ' Only the base SET clause goes here. Optional columns are appended below and
                    ' the WHERE clause is appended last, so any new SET fragment must be added
                    ' before that step.
                    cm.CommandText = "UPDATE [dbo].[SourceInfo] SET [ItemGuid]=@StoryGuid,[Value]=@Value,[LastCheckedDateUtc]=@LastCheckedDateUtc"

                    ' @SourceId is referenced only by the WHERE clause appended later. The story
                    ' GUID is stored as text, and a missing GUID writes NULL, which clears any
                    ' earlier value instead of keeping it.
                    cm.Parameters.Add("@SourceId", SqlDbType.Int).Value = source.Reference
                    cm.Parameters.Add("@StoryGuid", SqlDbType.NVarChar).Value = If(lastStoryGuid.HasValue, CObj(lastStoryGuid.Value.ToString()), DBNull.Value)
                    cm.Parameters.Add("@Value", SqlDbType.NVarChar).Value = source.Name
                    cm.Parameters.Add("@LastCheckedDateUtc", SqlDbType.DateTime2).Value = source.LastCheckedDateUtc

                    ' Without a retrieval date the LastRetrievalDateUtc column is omitted, so its
                    ' stored value stays unchanged.
                    If lastRetrievedDateUtc.HasValue Then
                        cm.CommandText &= ",[LastRetrievalDateUtc]=@LastRetrievalDateUtc"
                        cm.Parameters.Add("@LastRetrievalDateUtc", SqlDbType.DateTime2).Value = lastRetrievedDateUtc
                    End If

                    cm.CommandText &= " WHERE [SourceId] = @SourceId"
                    ' A failure here is not caught locally. It jumps to the outer Catch, so the
                    ' Sources update below is skipped for that call.
                    Await ExecuteNonQueryRetryAsync(cm, 5, 10)

                End Using

                ' The second command reuses the open connection. It takes the checked time from
                ' source.LastCheckedDateUtc, not from the lastRetrievedDateUtc argument.
                Using cm As New SqlCommand

                    cm.Connection = cn

                    cm.CommandText = "UPDATE [dbo].[Sources] SET [LastCheckedDateUtc] = @lastCheckedUtc "

                    cm.Parameters.Add("@Reference", SqlDbType.Int).Value = source.Reference
                    cm.Parameters.Add("@lastCheckedUtc", SqlDbType.DateTime2).Value = source.LastCheckedDateUtc

                    ' Optional columns are added only when a value is present. A missing import
                    ' date or story reference leaves the existing column values alone.
                    If source.LastSuccessfulImportDateUtc.HasValue Then
                        cm.CommandText &= ", [LastSuccessfulImportDateUtc] = @LastImport"
                        cm.Parameters.Add("@LastImport", SqlDbType.DateTime2).Value = source.LastSuccessfulImportDateUtc
                    End If

                    If lastStoryReference.HasValue Then
                        cm.CommandText &= ",[LastStoryId] = @LastStoryRef"
                        cm.Parameters.Add("@LastStoryRef", SqlDbType.Int).Value = lastStoryReference
                    End If

                    cm.CommandText &= " WHERE Reference=@Reference"

                    ' This inner Try reports a failed Sources update with its own message and
                    ' swallows it, so the outer Catch never sees it. The affected-row count is not
                    ' used.
                    Try
                        Dim result = Await ExecuteNonQueryRetryAsync(cm, 5, 10)

                    Catch ex As Exception
                        ReportError(String.Format(My.Resources.NewsResources.UpdatingLastCheckedInfoForNewsSourceErrorText, source.Name), ex, silentMode)
                    End Try

                End Using

            End Using

        Catch ex As Exception
            ' The outer handler covers opening the connection and the SourceInfo update, and
            ' passes an extra False argument to ReportError.
            ReportError(String.Format(My.Resources.NewsResources.GettingDatabaseConnectionUpdateLastCheckedInfoErrorText, source.Name), ex, silentMode, False)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "", "WriteNewsSourceLastCheckedAsync", "D:\Developer\Repos\MyriadPlayout6\MyriadNewsDatabaseCore6\News\NewsDatabase-Sources.vb", 270)
        End Try


    End Function


    ''' <summary>
    ''' Write new Source information to the database.
    ''' </summary>
    ''' <param name="source">The NewsSource to Write.</param>
    ''' <param name="silentMode">A value that indicates whether to run in silent mode.</param>
    ''' <returns>A Boolean value that indicates success or failure and an associated Message.</returns>
    Async Function WriteNewsSourceAsync(source As NewsSource, silentMode As Boolean) As Task(Of BooleanResult) Implements INewsDatabase.WriteNewsSourceAsync

        ___BRDebug.EnterMethod()

        ' Returns a plain false result with no message and no database or file activity.
        If source Is Nothing Then
            ___BRDebug.ExitMethod("no Source supplied")
            Return BooleanResult.FalseResult()
        End If

        Dim result As BooleanResult = Nothing

        ' The configuration file is saved before any database work. If saving throws, nothing is
        ' written to the database and the caller gets false with the exception message.
        Try

            'persist the xml configuration to file.
            Call source.Configuration.Save(source.ConfigurationFile)

            ' Uses the synchronous connection factory, unlike the awaited GetNewDbConnectionAsync
            ' in the method above.
            Using cn = GetNewDbConnection()
                Await WriteNewsSourceInternalAsync(cn, source, silentMode)
            End Using

            result = BooleanResult.TrueResult()

        Catch ex As Exception

            ReportError(String.Format(My.Resources.NewsResources.WritingNewsSourceToDatabaseErrorText, source.Name), ex, silentMode)

            result = New BooleanResult(False, ex.Message)

        Finally

            ___BRDebug.ExitMethod("result: " & result.ToString())

        End Try

        Return result

    End Function


    ''' <summary>
    ''' Writes a NewsSource object to the database.
    ''' </summary>
    ''' <param name="source">The source to write.</param>
    ''' <param name="silentMode">Indicates whether errors should be suppressed.</param>
    Friend Async Function WriteNewsSourceInternalAsync(cn As SqlConnection, source As NewsSource, silentMode As Boolean) As Task Implements INewsDatabase.WriteNewsSourceInternalAsync

        ' One timestamp is captured so that the update, the insert and source.LastModifiedDateUtc
        ' all carry the same UTC value.
        Dim nowTime = Now()
        Dim nowUtc = nowTime.ToUniversalTime

        ' s and source refer to the same object, so the Reference assigned after an insert is
        ' visible through s.
        Dim s = source

        ___BRDebug.Append($"Trying to update Source '{s.Name}'", DebugMode.Verbose, DebugIndent.None)

        Dim sql = "UPDATE [dbo].[Sources] 
                                        SET [SourceName] = @SourceName,
                                        [ConfigurationFile]=@ConfigurationFile,
                                        [IsEnabled] = @IsEnabled ,
                                        [CaptureRangeStart] = @CaptureRangeStart,
                                        [CaptureRangeEnd] = @CaptureRangeEnd ,
                                        [LastCheckedDateUtc] = @LastCheckedDateUtc,
                                        [LastModifiedDateUtc] = @LastModifiedDateUtc
                                        WHERE Reference=@Reference"

        ' An update is tried first. A source not yet stored has a Reference that matches no row,
        ' which is what sends it down the insert path.
        Using cmUpdate As New SqlCommand(sql, cn)

            cmUpdate.Parameters.Add("@Reference", SqlDbType.Int).Value = s.Reference
            cmUpdate.Parameters.Add("@ConfigurationFile", SqlDbType.NVarChar).Value = s.ConfigurationFile
            cmUpdate.Parameters.Add("@SourceName", SqlDbType.NVarChar).Value = s.Name
            cmUpdate.Parameters.Add("@IsEnabled", SqlDbType.Bit).Value = s.IsEnabled
            cmUpdate.Parameters.Add("@CaptureRangeStart", SqlDbType.Int).Value = s.MediaRangeStartId
            cmUpdate.Parameters.Add("@CaptureRangeEnd", SqlDbType.Int).Value = s.MediaRangeEndId
            cmUpdate.Parameters.Add("@LastCheckedDateUtc", SqlDbType.DateTime2).Value = IIf(IsDBNull(s.LastCheckedDateUtc), DBNull.Value, s.LastCheckedDateUtc)
            cmUpdate.Parameters.Add("@LastModifiedDateUtc", SqlDbType.DateTime2).Value = nowUtc

            ' Zero affected rows means no row exists for this Reference. Despite the "failed"
            ' debug text, execution continues into the insert.
            If Await ExecuteNonQueryRetryAsync(cmUpdate, 5, 10) = 0 Then

                ___BRDebug.Append($"failed to update/insert Source information somehow", DebugMode.Verbose, DebugIndent.None)

                ' The insert omits Reference because the table supplies the identity.
                ' SCOPE_IDENTITY returns the key generated in this batch, cast to int and read
                ' back as a scalar.
                Using cmInsert As New SqlCommand("BEGIN 
    INSERT INTO [dbo].[Sources]
           ([SourceName],[ConfigurationFile],[IsEnabled],[CaptureRangeStart],[CaptureRangeEnd],[LastCheckedDateUtc],[LastModifiedDateUtc])
     VALUES
           (@SourceName,@ConfigurationFile,@IsEnabled, @CaptureRangeStart,@CaptureRangeEnd, @LastCheckedDateUtc,@LastModifiedDateUtc)
    SELECT CAST(SCOPE_IDENTITY() AS int)
  END", cn)

                    cmInsert.Parameters.Add("@ConfigurationFile", SqlDbType.NVarChar).Value = s.ConfigurationFile
                    cmInsert.Parameters.Add("@SourceName", SqlDbType.NVarChar).Value = s.Name
                    cmInsert.Parameters.Add("@IsEnabled", SqlDbType.Bit).Value = s.IsEnabled
                    cmInsert.Parameters.Add("@CaptureRangeStart", SqlDbType.Int).Value = s.MediaRangeStartId
                    cmInsert.Parameters.Add("@CaptureRangeEnd", SqlDbType.Int).Value = s.MediaRangeEndId
                    cmInsert.Parameters.Add("@LastCheckedDateUtc", SqlDbType.DateTime2).Value = IIf(IsDBNull(s.LastCheckedDateUtc), DBNull.Value, s.LastCheckedDateUtc)
                    cmInsert.Parameters.Add("@LastModifiedDateUtc", SqlDbType.DateTime2).Value = nowUtc

                    Dim result = Await ExecuteScalarRetryAsync(cmInsert, 5, 250)

                    ' The new key is written back to the source object. For example, if the update
                    ' touched 0 rows and the insert returned 42, the feed write below runs with
                    ' Reference 42.
                    source.Reference = CInt(result)

                End Using

            End If

            '  need to set this so the caller knows that it was successful.
            source.LastModifiedDateUtc = nowUtc

            ' Only RSS-type text configurations write extra data. The feeds are written after the
            ' Sources row exists because they are keyed by s.Reference.
            Select Case s.Configuration.TextConfigurationType

                Case NewsSourceTextBase.TextSourceTypeEnum.RssFeed

                    Dim item = TryCast(s.Configuration.TextConfiguration, TextSourceRss)

                    ' If the configuration claims the RssFeed type but the object is not a
                    ' TextSourceRss, no feeds are written and no error is raised.
                    If item IsNot Nothing Then
                        Await WriteTwitterRssFeedsAsync(TwitterRssInfo.FeedTypeEnum.Rss, s.Reference, item.RssFeeds, silentMode)

                    Else
                        ' do nuthin.

                    End If

                Case Else

                    ' do nuthin.

            End Select

        End Using


    End Function


End Class
End Namespace
