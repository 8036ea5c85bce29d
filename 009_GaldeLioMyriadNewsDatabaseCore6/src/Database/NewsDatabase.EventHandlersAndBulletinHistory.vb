' Reads a bulletin's edit history and checks whether a bulletin category still has bulletins, and
' declares the delegate signatures and housekeeping event arguments that go with the news
' database. Each query method opens its own connection inside Using blocks, binds its input as a
' SQL parameter and runs the command through a retry helper, so nothing is shared between calls.
' Failures surface in two ways: the first two methods return the exception inside their result
' object, while BulletinCategoryContainsItemsAsync logs it and reports the category as in use.
Imports System.Web
Imports GaldeLio.Common6
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.MediaItemEventArgs
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Bulletins
Imports GaldeLio.MyriadDatabaseCore6.News.BulletinStories
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.EditHistory
Imports GaldeLio.MyriadDatabaseCore6.News.Enums
Imports GaldeLio.MyriadDatabaseCore6.News.Livebox
Imports GaldeLio.MyriadDatabaseCore6.News.SendTo
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6.Capture

Namespace Database
Partial Public Class NewsDatabase
#Region "Property - INotifyPropertyChanged"
#End Region

#Region "Properties (public)"
#End Region

#Region "Properties (private)"
#End Region

#Region "News Database Settings"
    ''' <summary>
    ''' The housekeeping category delegate takes the HousekeepingEventArgs class defined below, the
    ''' started and finished delegates take plain EventArgs, and the item-deleted and story-written
    ''' delegates share one argument type over NewsItemBase.
    ''' </summary>
    Public Delegate Sub BulletinSavedEventHandler(ByVal sender As Object, ByVal e As UnitaryEventArgs(Of Bulletin))
    Public Delegate Sub HouseKeepingCategoryEventHandler(ByVal sender As Object, ByVal e As HousekeepingEventArgs)
    Public Delegate Sub HouseKeepingFinishedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Public Delegate Sub HouseKeepingStartedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Public Delegate Sub ItemDeletedEventHandler(ByVal sender As Object, ByVal e As UnitaryEventArgs(Of NewsItemBase))
    Public Delegate Sub StoryWrittenEventHandler(ByVal sender As Object, ByVal e As UnitaryEventArgs(Of NewsItemBase))
#End Region

#Region "News Database read routines"
    ''' <summary>
    ''' Read the edit history for a bulletin
    ''' </summary>
    ''' <param name="reference"></param>
    ''' <returns>a list of edit history entries</returns>
    Public Async Function ReadBulletinEditHistoryAsync(ByVal reference As Integer) As Task(Of ObjectResult(Of List(Of EditHistoryItem))) Implements INewsDatabase.ReadBulletinEditHistoryAsync
        ' Any exception, from connecting through reading, is caught and returned inside the
        ' ObjectResult instead of being thrown, so callers must check the result rather than wrap
        ' the call in Try.
        Try
            Dim hist As New List(Of EditHistoryItem)
            Using SQCn As SqlClient.SqlConnection = Await GetNewDbConnectionAsync()
                ' Rows come back ordered by ActionDateUtc, so the list runs oldest first; the item
                ' type is a fixed literal in the SQL text, and only the bulletin reference is a
                ' parameter.
                Using SQCmd As New SqlClient.SqlCommand($"SELECT [ActionDateUtc],[LoginName],[ComputerName],[Notes] FROM [EditHistory] WHERE [ItemReference] = @BullRef AND [ItemType] = {43} ORDER BY [ActionDateUtc]", SQCn)
                    SQCmd.Parameters.AddWithValue("@BullRef", reference)
                    Using SQRd As SqlClient.SqlDataReader = Await ExecuteReaderRetryAsync(SQCmd, 5, 250)
                        Do While Await SQRd.ReadAsync = True
                            Dim b As New EditHistoryItem
                            ' If SafeItem hands back Nothing, CDate turns it into the default Date
                            ' value rather than throwing, so a missing timestamp shows up as that
                            ' default.
                            b.TimestampUtc = CDate(SafeItem(SQRd, "ActionDateUtc", Nothing))
                            b.LoginName = SafeItem(SQRd, "LoginName", Nothing)
                            b.LocationName = SafeItem(SQRd, "ComputerName", Nothing)
                            b.Notes = SafeItem(SQRd, "Notes", Nothing)
                            hist.Add(b)
                        Loop
                    End Using
                End Using
            End Using
            ' A bulletin with no history gives an empty list, not Nothing.
            Return New ObjectResult(Of List(Of EditHistoryItem))(hist)
        Catch ex As Exception
            Return New ObjectResult(Of List(Of EditHistoryItem))(ex)
        End Try
    End Function
#End Region

#Region "Bulletin Category conditional routines"
    ''' <summary>
    ''' Determine if a category current has bulletins assigned to it
    ''' </summary>
    ''' <param name="category"></param>
    ''' <returns></returns>
    Public Async Function IsBulletinCategoryInUseAsync(ByVal category As Integer) As Task(Of BooleanResult) Implements INewsDatabase.IsBulletinCategoryInUseAsync
        Try
            Using SQCn As SqlClient.SqlConnection = Await GetNewDbConnectionAsync()
                ' TOP 1 stops at the first matching bulletin, because only existence matters and
                ' not the count.
                Using SQCmd As New SqlClient.SqlCommand("SELECT TOP 1 ([Reference]) FROM [Bulletins] WHERE [Category] = @Cat", SQCn)
                    SQCmd.Parameters.AddWithValue("@Cat", category)
                    Dim obj As Object = Await ExecuteScalarRetryAsync(SQCmd, 5, 250)
                    ' Any non-Nothing scalar counts as in use; unlike
                    ' BulletinCategoryContainsItemsAsync, a query failure comes back as an
                    ' exception result, not as True.
                    Return New BooleanResult(obj IsNot Nothing)
                End Using
            End Using
        Catch ex As Exception
            Return New BooleanResult(ex)
        End Try
    End Function

    Public Async Function BulletinCategoryContainsItemsAsync(ByVal category As GaldeLio.MyriadDatabaseCore6.News.Database.Category) As Task(Of Boolean)
        Dim resp As Boolean
        ' A missing category or a reference of zero or below returns False at once, before tracing
        ' starts and without querying, so no enter or exit trace is written for it.
        If category Is Nothing OrElse category.Reference <= 0 Then Return False
        ___BRDebug.EnterMethod2(DebugMode.News, "", "BulletinCategoryContainsItemsAsync", "D:\Developer\Repos\MyriadPlayout6\MyriadNewsDatabaseCore6\News\NewsDatabase-Bulletins.vb", 467)
        Try
            Try
                ' The connection comes from the shared SQL connection settings for DatabaseName,
                ' not from GetNewDbConnectionAsync as in the other methods.
                Using SQCn As SqlClient.SqlConnection = Await SharedSettings.FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, True)
                    Using SQCmd As New SqlClient.SqlCommand("SELECT TOP 1 [Reference] FROM [Bulletins] WHERE [Category] = @CategoryID", SQCn)
                        SQCmd.Parameters.AddWithValue("@CategoryID", category.Reference)
                        Dim it As Object = Await ExecuteScalarRetryAsync(SQCmd, 5, 250)
                        resp = it IsNot Nothing
                    End Using
                End Using
            Catch ex As Exception
                ' The exception is logged, and resp is set to True, so a failed query reads the
                ' same as a category that is in use.
                ___BRDebug.AppendException2(ex)
                resp = True
            End Try
        Finally
            ' Sitting in the outer Finally, the exit trace runs whether the query succeeds or the
            ' inner Catch handles a failure, so every traced entry is paired with an exit.
            ___BRDebug.ExitMethod2(DebugMode.News, "", "BulletinCategoryContainsItemsAsync", "D:\Developer\Repos\MyriadPlayout6\MyriadNewsDatabaseCore6\News\NewsDatabase-Bulletins.vb", 483)
        End Try
        Return resp
    End Function
#End Region
End Class

''' <summary>
''' Immutable event data for housekeeping: each value is set once in the constructor and exposed
''' only through read-only properties.
''' </summary>
Public Class HousekeepingEventArgs
    Inherits EventArgs

#Region "Class properties"
    Public ReadOnly Property ItemType As NewsItemTypeEnum
        Get
            Return _ItemType
        End Get
    End Property
    Public ReadOnly Property Category As Integer
        Get
            Return _Category
        End Get
    End Property
    Public ReadOnly Property Action As String
        Get
            Return _Action
        End Get
    End Property
    Public ReadOnly Property Exception As Exception
        Get
            Return _Exception
        End Get
    End Property
#End Region

#Region "Class variables"
    Private _ItemType As NewsItemTypeEnum
    Private _Category As Integer
    Private _Action As String
    Private _Exception As Exception
#End Region

#Region "New & Clone"
    ''' <summary>
    ''' The exception is optional and stays Nothing when none is passed, so handlers can test
    ''' Exception to tell a failed action from a normal one.
    ''' </summary>
    Public Sub New(ByVal itemType As NewsItemTypeEnum, ByVal category As Integer, ByVal action As String, Optional ByVal exception As Exception = Nothing)
        _ItemType = itemType
        _Category = category
        _Action = action
        _Exception = exception
    End Sub
#End Region

#Region "Class methods"
#End Region

#Region "Class property events"
#End Region

End Class
End Namespace
