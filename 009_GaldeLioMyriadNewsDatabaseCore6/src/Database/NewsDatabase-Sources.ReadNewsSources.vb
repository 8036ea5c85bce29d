' Reads news sources from the Sources table. ReadNewsSourcesAsync lists the references and calls
' ReadNewsSourceAsync for each one. That call opens its own connection and maps the row to a
' NewsSource, filling in defaults for empty columns. It then loads a configuration file from the
' news Sources folder if one exists, and for RSS-type sources it attaches the feeds from
' ReadTwitterRssFeedsAsync. Exceptions at the connection, command and reader stages are caught and
' passed to ReportError with a message for that stage, and EnterMethod2 and ExitMethod2 bracket
' every call.
Imports System.ComponentModel
Imports System.IO
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadNewsDatabaseCore6.Capture
Imports GaldeLio.MyriadNewsDatabaseCore6.Database
Imports GaldeLio.MyriadNewsDatabaseCore6.My.Resources
Imports GaldeLio.MyriadNewsDatabaseCore6.Sources

Namespace Database
    Partial Public Class NewsDatabase
        Implements INewsDatabase, INotifyPropertyChanged

#Region "Public Methods"

#Region "News Source Info methods"

        ''' <summary>
        ''' Builds the list one source at a time and skips any reference for which
        ''' ReadNewsSourceAsync returns Nothing. If a reader error is caught part way through, the
        ''' list still holds the sources read before it.
        ''' </summary>
        Public Async Function ReadNewsSourcesAsync(locationId As Integer?, silentMode As Boolean) As Task(Of List(Of NewsSource))
            EnterMethod2()

            Dim return_Value As New List(Of NewsSource)

            ' get the news sources from the database
            Try
                ' This connection stays open with its reader active while each nested
                ' ReadNewsSourceAsync opens a connection of its own, so each loop pass uses two
                ' connections.
                Dim cn As SqlClient.SqlConnection = Await GetNewDbConnectionAsync()
                Using cn

                    Try
                        ' References of zero or below are never listed.
                        Dim cm As New SqlClient.SqlCommand("SELECT [Reference] FROM [Sources] WHERE Reference > 0", cn)
                        Using cm

                            Try
                                Dim r As Data.SqlClient.SqlDataReader = Await cm.ExecuteReaderAsync()
                                Using r

                                    ' Each row costs a further query, one round trip per source.
                                    Do While Await r.ReadAsync

                                        ' initiate and read all news source info
                                        Dim item As NewsSource = Await ReadNewsSourceAsync(r.Item("Reference"), silentMode)

                                        If Not item Is Nothing Then
                                            return_Value.Add(item)
                                        End If

                                    Loop

                                End Using

                            Catch ex As Exception
                                ReportError(NewsResources.ReadingNewsSourceFromDatabaseErrorText, ex, silentMode)
                            End Try

                        End Using

                    Catch ex As Exception
                        ReportError(NewsResources.CreatingSqlCommandToReadNewsSourceErrorText, ex, silentMode)
                    End Try

                End Using

            Catch ex As Exception
                ReportError(NewsResources.OpeningConnectionToDatabaseToReadNewsSourceErrorText, ex, silentMode, False)
            Finally
                ExitMethod2()
            End Try

            Return return_Value

        End Function


        ''' <summary>
        ''' Returns Nothing when no row matches the reference or when an error is caught before the
        ''' row is mapped.
        ''' </summary>
        Public Async Function ReadNewsSourceAsync(reference As Integer, silentMode As Boolean) As Task(Of NewsSource)
            EnterMethod2(, $"Reference:{reference.ToString}")
            Dim return_Value As NewsSource = Nothing

            ' get the news source from the database
            Try
                Dim cn As SqlClient.SqlConnection = Await GetNewDbConnectionAsync()
                Using cn

                    Try
                        Dim cm As New SqlClient.SqlCommand("SELECT * FROM [Sources] WHERE Reference=@Reference", cn)
                        Using cm

                            cm.Parameters.AddWithValue("@reference", reference)

                            Try
                                Dim r As SqlClient.SqlDataReader = Await cm.ExecuteReaderAsync()
                                Using r

                                    ' read the news source found
                                    If Await r.ReadAsync Then
                                        Dim item As New NewsSource
                                        With item

                                            .NewsDatabase = Me

                                            ' SafeItem supplies the given fallback when a column
                                            ' can't be read. For example, a source with no capture
                                            ' range gets 9501 to 9999, and a missing IsEnabled
                                            ' counts as enabled.
                                            .Reference = SafeItem(Of Integer)(r, "Reference", 0)
                                            .ConfigurationFile = SafeItem(Of String)(r, "ConfigurationFile", "")
                                            .Name = SafeItem(Of String)(r, "SourceName", "")
                                            .IsEnabled = SafeItem(Of Boolean)(r, "IsEnabled", True)
                                            .MediaRangeStartId = SafeItem(Of Integer)(r, "CaptureRangeStart", 9501)
                                            .MediaRangeEndId = SafeItem(Of Integer)(r, "CaptureRangeEnd", 9999)

                                            ' Nothing converted to Date gives Date.MinValue, so a
                                            ' missing date reads as MinValue rather than as no
                                            ' value.
                                            .LastCheckedDateUtc = SafeItem(Of Date)(r, "LastCheckedDateUtc", Nothing)

                                            .LastSuccessfulImportDateUtc = SafeItem(Of Date)(r, "LastSuccessfulImportDateUtc", Nothing)
                                            ' Nothing converted to Integer is 0, so a source with
                                            ' no recorded story gets 0.
                                            .LastSuccessfulImportStoryId = SafeItem(Of Integer)(r, "LastStoryId", Nothing)

                                            .LastModifiedDateUtc = SafeItem(Of Date)(r, "LastModifiedDateUtc", Nothing)

                                        End With

                                        ' read item configuration
                                        Dim config As New NewsSourceConfiguration
                                        With config

                                            .NewsSource = item

                                            ' create configuration filename 
                                            Dim str = Path.Combine(FileLocations.News, "Sources", item.ConfigurationFile)
                                            ' When the file is missing, the default-constructed
                                            ' configuration is still attached to the item below.
                                            If CheckFileExists(str) = True Then
                                                .Read(str)
                                            End If

                                        End With

                                        ' save the configuration object
                                        item.Configuration = config

                                        ' Logs the returned source through Append so the trace
                                        ' shows which source was read.
                                        Dim message As String = $"Returning: '{item.ToString}'"
                                        Append(message)

                                        ' set the returnValue - to be returned to the calling procedure
                                        return_Value = item

                                    Else
                                        ' A missing row is only logged, not reported as an error,
                                        ' and the method returns Nothing.
                                        Dim message As String = $"failed: No News Source Info found for reference {reference}"
                                        Append(message)
                                    End If

                                End Using

                            Catch ex As Exception
                                ReportError(NewsResources.ReadingNewsSourceFromDatabaseErrorText, ex, silentMode)
                            End Try

                        End Using

                        ' read the source's feeds from database
                        If Not return_Value Is Nothing Then

                            ' The feed lookup runs after the command and reader blocks have
                            ' closed, while the connection is still open. Text configuration types
                            ' other than RssFeed match no Case and get no feeds.
                            Select Case return_Value.Configuration.TextConfigurationType
                                Case NewsSourceTextBase.TextSourceTypeEnum.RssFeed

                                    ' import RSS Feeds if source type is RSS
                                    Dim Rss As List(Of TwitterRssInfo) = Await ReadTwitterRssFeedsAsync(TwitterRssInfo.FeedTypeEnum.Rss, return_Value.Reference, True)
                                    ' If TextConfiguration is not a TextSourceRss, the feeds just
                                    ' read are dropped.
                                    Dim r As TextSourceRss = TryCast(return_Value.Configuration.TextConfiguration, TextSourceRss)
                                    If Not r Is Nothing Then
                                        r.RssFeeds = Rss
                                    End If

                            End Select
                        End If

                    Catch ex As Exception
                        ' Besides command creation, this catch also receives exceptions from the
                        ' feed lookup, because that lookup sits inside this Try.
                        ReportError(NewsResources.CreatingSqlCommandToReadNewsSourceErrorText, ex, silentMode)
                    End Try

                End Using

            Catch ex As Exception
                ReportError(NewsResources.OpeningConnectionToDatabaseToReadNewsSourceErrorText, ex, silentMode, False)
            Finally
                ' Running in Finally, ExitMethod2 pairs with EnterMethod2 on every path.
                ExitMethod2()
            End Try

            Return return_Value

        End Function


#End Region

#End Region


    End Class
End Namespace
