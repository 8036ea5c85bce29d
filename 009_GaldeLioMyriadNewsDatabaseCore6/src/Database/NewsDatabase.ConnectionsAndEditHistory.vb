' Opens SQL Server connections for the news database and records edit-history rows, including when
' a bulletin is deleted. Public history and delete methods open their own connection and report
' failure through a BooleanResult instead of throwing. They pass that connection to the private
' history overload so the audit insert shares the caller's connection and transaction. A separate
' method stores the last filed date for stories or bulletins as a string setting.
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Text
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Enums
Imports GaldeLio.MyriadNewsDatabaseCore6.My.Resources
Imports System.Transactions

Namespace Database

    Partial Public Class NewsDatabase
        Implements INotifyPropertyChanged, INewsDatabase

#Region "Database Connections"

        ''' <summary>
        ''' The caller owns the returned open connection and must dispose it. If opening fails, the
        ''' exception is tracked, the unopened connection is disposed and the error is rethrown.
        ''' </summary>
        Public Async Function GetNewDbConnectionAsync() As Task(Of SqlConnection)
            Dim MyConnection As New SqlConnection(_DatabaseConnectionString)
            Try
                Await MyConnection.OpenAsync
                Return MyConnection
            Catch ex As Exception
                MetricsWatcher.TrackException(ex, "gettingNewDbConnection", Nothing, Nothing)
                MyConnection.Dispose()
                Throw
            End Try
        End Function

#End Region

#Region "History"

        ''' <summary>
        ''' Only a failure to open the connection is caught here. Insert errors come back from the
        ''' private overload as an unsuccessful result.
        ''' </summary>
        Public Async Function AddToEditHistoryAsync(itemType As NewsItemTypeEnum, reference As Integer, historyDateUtc As Date, notes As String) As Task(Of BooleanResult) Implements INewsDatabase.AddToEditHistoryAsync
            Try
                Using conn = Await GetNewDbConnectionAsync()
                    Return Await AddToEditHistoryAsync(conn, itemType, reference, historyDateUtc, notes)
                End Using
            Catch ex As Exception
                Return New BooleanResult(False, ex)
            End Try
        End Function

#End Region

        ''' <summary>
        ''' Deletes the given category IDs of the Destination type through the shared category
        ''' deletion routine.
        ''' </summary>
        Private Async Function DeleteDestinationsAsync(conn As SqlConnection, existingCatIDs As List(Of Integer)) As Task(Of BooleanResult)
            Return Await DeleteCategoriesAsync(conn, CategoryTypeEnum.Destination, existingCatIDs)
        End Function

        Public Async Function DeleteBulletinAsync(reference As Integer) As Task(Of BooleanResult) Implements INewsDatabase.DeleteBulletinAsync
            Try
                ' The scope is created before the connection is opened, so the connection enlists
                ' in the ambient transaction. Both deletes and the history insert then commit or
                ' roll back together.
                Using ts = DatabaseMethods.CreateTransactionScope(Transactions.IsolationLevel.ReadCommitted)
                    Using conn = Await GetNewDbConnectionAsync()
                        Dim sb As New StringBuilder("")
                        ' Bulletin items are removed before their parent bulletin row. Both
                        ' statements reuse the single @Ref parameter in one batch.
                        sb.AppendLine("DELETE FROM [BulletinItems] WHERE [BulletinReference] = @Ref;")
                        sb.AppendLine("DELETE FROM [Bulletins] WHERE [Reference] = @Ref;")
                        Using comm As New SqlCommand(sb.ToString, conn)
                            comm.Parameters.AddWithValue("@Ref", reference)
                            Await comm.ExecuteNonQueryRetryAsync(5, 250)
                        End Using
                        ' History is written on the same enlisted connection, so it is part of the
                        ' transaction. An unsuccessful result returns early, before the scope is
                        ' completed, which rolls back the deletes.
                        Dim historyResult = Await AddToEditHistoryAsync(conn, NewsItemTypeEnum.Bulletin, reference, Date.UtcNow, NewsResources.BulletinDeletedText)
                        If Not historyResult.Success Then Return historyResult
                    End Using
                    ' Reached only if nothing above threw or failed; otherwise disposing the scope
                    ' rolls every statement back.
                    ts.Complete()
                End Using
                Return New BooleanResult(True)
            Catch ex As Exception
                ' Any exception, including one raised when the scope is disposed, becomes an
                ' unsuccessful result instead of propagating.
                Return New BooleanResult(ex)
            End Try
        End Function

        ''' <summary>
        ''' Exceptions are returned as a failed result rather than thrown, so callers must check
        ''' Success themselves, as DeleteBulletinAsync does.
        ''' </summary>
        Private Async Function AddToEditHistoryAsync(conn As SqlConnection, itemType As NewsItemTypeEnum, reference As Integer, historyDateUtc As Date, notes As String) As Task(Of BooleanResult)
            Try
                Using comm As New SqlCommand("INSERT INTO [EditHistory] ([ItemType],[ItemReference],[ActionDateUtc],[LoginName],[ComputerName],[Notes]) VALUES (@ItemType,@ItemReference,@ActionDate,@LoginName,@ComputerName,@Notes)", conn)
                    With comm.Parameters
                        .AddWithValue("@ItemType", itemType)
                        .AddWithValue("@ItemReference", reference)
                        .AddWithValue("@ActionDate", historyDateUtc)
                        ' A null CurrentUser gives Nothing through the null-conditional, which is
                        ' stored as DBNull.
                        .AddWithValue("@LoginName", If(CObj(CType(CurrentUser, Contact)?.LoginName), DBNull.Value))
                        .AddWithValue("@ComputerName", My.Computer.Name.ToUpper)
                        .AddWithValue("@Notes", notes)
                    End With
                    Await comm.ExecuteNonQueryRetryAsync(5, 250)
                End Using
                Return New BooleanResult(True)
            Catch ex As Exception
                Return New BooleanResult(False, ex)
            End Try
        End Function

        ''' <summary>
        ''' The awaited completed task only satisfies the Async signature. All the real work below
        ''' runs synchronously.
        ''' </summary>
        Public Async Function SetLastItemFiledAsync(ItemType As NewsItemTypeEnum, ItemDate As Date) As Task(Of BooleanResult) Implements INewsDatabase.SetLastItemFiledAsync
            Await Task.CompletedTask
            Dim SettingReference As String = ""
            Select Case ItemType
                Case NewsItemTypeEnum.Story
                    SettingReference = "Stories.LastItemFiled"
                Case NewsItemTypeEnum.Bulletin
                    SettingReference = "Bulletins.LastItemFiled"
                ' Item types other than Story and Bulletin return a failure without opening a
                ' connection.
                Case Else
                    Return New BooleanResult(False, NewsResources.InvalidItemTypeErrorText)
            End Select
            Try
                ' This uses a connection from the shared SQL settings rather than
                ' GetNewDbConnectionAsync.
                Using conn = FileLocations.SqlConnectionSettings.GetDatabaseConnection(DatabaseName, True)
                    ' The date is written as a string formatted by the current culture's ToString.
                    NewsDbCoreShared.WriteStringSettingToDatabase(conn, SettingReference, ItemDate.ToString, "", True)
                End Using
                Return New BooleanResult(True)
            Catch ex As Exception
                Return New BooleanResult(False, ex)
            End Try
        End Function

    End Class
End Namespace
