' Reads story statistics and single-story details from the news SQL database, and records when the
' latest story or bulletin was filed. Each method opens its own connection through
' GetNewDbConnectionAsync and disposes it before returning, so no connection state is shared
' between calls. The counting methods wrap both success and failure in an IntegerResult, while
' ReadStoryInfoAsync returns an unfilled StoryInfo when nothing can be read.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6
Imports System.Data.SqlClient
Imports GaldeLio.MyriadDatabaseCore6.News.Enums
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadDatabaseCore6.News.Bulletins
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadNewsDatabaseCore6.My.Resources
Imports GaldeLio.MyriadNewsDatabaseCore6.Common
Imports System.ServiceModel
Imports GaldeLio.MyriadDatabaseCore6.News.Contacts

Namespace LegacyMyriad4
Partial Public Class MyriadNewsDatabase4
    Implements INewsDatabase, INewsSr6, System.ComponentModel.INotifyPropertyChanged
#Region "Database methods"

#Region "Stories"
    ''' <summary>
    ''' Counts the non-null Reference values in Stories. EnterMethod and ExitMethod are paired
    ''' through Finally, so the exit is logged on every path, including the error return.
    ''' </summary>
    Public Async Function ReadTotalNumberStoriesAsync() As Task(Of IntegerResult) Implements INewsDatabase.ReadTotalNumberStoriesAsync
        Const Method_Name = "ReadTotalNumberStoriesAsync"
        EnterMethod(Method_Name)
        Try
            Using connection = Await Me.GetNewDbConnectionAsync
                Using command = New SqlCommand("SELECT count([Reference]) FROM [Stories]", connection)
                    ' ExecuteScalarAsync returns an Object, and the count is converted implicitly
                    ' to Integer.
                    Dim total As Integer = Await command.ExecuteScalarAsync()
                    Return New IntegerResult(total)
                End Using
            End Using
        Catch ex As Exception
            ' Failures are reported here, and the message and exception go back inside the
            ' IntegerResult instead of being thrown.
            Dim msg = ReportError(NewsResources.ReadingTotalNumberOfStoriesFromDatabaseErrorText, ex)
            Return New IntegerResult(msg, ex)
        Finally
            ExitMethod(Method_Name)
        End Try
    End Function

    ''' <summary>
    ''' Gives the same count, limited to rows whose Created is at or after the boundary. A boundary
    ''' of midnight UTC includes a story created exactly at midnight.
    ''' </summary>
    Public Async Function ReadTotalNumberStoriesAsync(createdSinceUtc As Date) As Task(Of IntegerResult) Implements INewsDatabase.ReadTotalNumberStoriesAsync
        Const Method_Name = "ReadTotalNumberStoriesAsync"
        EnterMethod(Method_Name)
        Try
            Using connection = Await Me.GetNewDbConnectionAsync
                Using command = New SqlCommand("SELECT count([Reference]) FROM [Stories] WHERE Created>=@createdSinceUtc", connection)
                    ' Created holds UTC times, so the UTC boundary is passed as given.
                    command.Parameters.AddWithValue("@createdSinceUtc", createdSinceUtc)
                    Dim total As Integer = Await command.ExecuteScalarAsync()
                    Return New IntegerResult(total)
                End Using
            End Using
        Catch ex As Exception
            Dim msg = ReportError(NewsResources.ReadingTotalNumberOfStoriesFromDatabaseErrorText, ex)
            Return New IntegerResult(msg, ex)
        Finally
            ExitMethod(Method_Name)
        End Try
    End Function
#End Region

#Region "Bulletins"
    Public Async Function SetLastItemFiledAsync(ItemType As NewsItemTypeEnum, ItemDate As Date) As Task(Of BooleanResult) Implements INewsDatabase.SetLastItemFiledAsync
        'This logic is used to determine what type of NewsItem was last filed
        Dim settingName As String
        ' Only Story and Bulletin map to a setting key. Any other type returns a default
        ' BooleanResult before a connection is opened.
        Select Case ItemType
            Case NewsItemTypeEnum.Story
                settingName = "Stories.LastItemFiled"
            Case NewsItemTypeEnum.Bulletin
                settingName = "Bulletins.LastItemFiled"
            Case Else
                Return New BooleanResult
        End Select
        Try
            Using connection = Await Me.GetNewDbConnectionAsync
                ' The date is written as text in the current culture's ToString format, so code
                ' reading this setting must parse it the same way.
                WriteSettingToDatabase(connection, settingName, ItemDate.ToString, "", True)
            End Using
            Return New BooleanResult(True)
        Catch ex As Exception
            ' The exception is not reported, so the caller only sees the default BooleanResult.
            Return New BooleanResult
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Looks up one story by reference. If no row matches or any step throws, the StoryInfo keeps
    ''' its constructor defaults.
    ''' </summary>
    Private Async Function ReadStoryInfoAsync(reference As Integer) As Task(Of StoryInfo) Implements INewsDatabase.ReadStoryInfoAsync
        Dim news As New StoryInfo
        Dim command_string = "SELECT [Reference],[GUID],[Author],[ApprovedBy],[Used],[Title],[Category],[Created],[LastModified] FROM [Stories] WHERE [Reference] = @StoryRef"
        Try
            Using connection = Await Me.GetNewDbConnectionAsync
                Using command = New SqlCommand(command_string, connection)
                    command.Parameters.AddWithValue("@StoryRef", reference)
                    Using reader = Await command.ExecuteReaderRetryAsync()
                        Dim data_found = Await reader.ReadAsync()
                        If data_found Then
                            news.Reference = SafeItem(Of Integer)(reader, "Reference")
                            news.Author = SafeItem(reader, "Author")
                            news.ApprovedBy = SafeItem(reader, "ApprovedBy")
                            news.Used = SafeItem(reader, "Used")
                            news.Title = SafeItem(reader, "Title")
                            ' Category falls back to 1 when SafeItem cannot supply a value.
                            news.Category = SafeItem(Of Integer)(reader, "Category", 1)
                            ' One timestamp, taken before both reads, is the fallback for both
                            ' Created and LastModified, so a story missing both values gets
                            ' identical dates.
                            Dim default_date = Date.UtcNow()
                            news.CreatedDateUtc = SafeItem(reader, "Created", default_date)
                            news.LastModifiedDateUtc = SafeItem(reader, "LastModified", default_date)
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            'Eat the error
        End Try
        Return news
    End Function



#End Region

End Class
End Namespace
