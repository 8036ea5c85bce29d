' Loads one news bulletin and its ordered items from SQL Server by reference, as part of the
' MyriadNewsDatabase4 implementation of INewsDatabase. The header row is read first; if none is
' found, a not-found result is returned at once. Otherwise the item rows are read on the same
' connection in Position order, and story-type items get their story details loaded as well. The
' connection is opened once and reused for both queries, and each reader is closed before the next
' command runs.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Net.Http

Imports Newtonsoft.Json

Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Bulletins
Imports GaldeLio.MyriadDatabaseCore6.News.Categories
Imports GaldeLio.MyriadDatabaseCore6.News.Clocks
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Enums
Imports GaldeLio.MyriadDatabaseCore6.News.Runs
Imports GaldeLio.MyriadDatabaseCore6.News.SportsReporting
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadDatabaseCore6.News.Writers
Imports GaldeLio.MyriadNewsDatabaseCore6.LegacyMyriad4.SearchHelpers

Namespace LegacyMyriad4

Partial Public Class MyriadNewsDatabase4
    Implements INewsDatabase
    Implements INewsSr6
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Returns an ObjectResult holding the bulletin, or a result with no bulletin and the not-found
    ''' message when no header row exists.
    ''' </summary>
    Public Async Function ReadBulletinAsync(ByVal reference As Integer) As Task(Of ObjectResult(Of Bulletin)) Implements INewsDatabase.ReadBulletinAsync
        Dim ret As ObjectResult(Of Bulletin)
        Using conn = Await GetNewDbConnectionAsync()
            Using cmd As New SqlCommand("SELECT * FROM [Bulletins] WHERE [Reference] = @Ref", conn)
                cmd.Parameters.AddWithValue("@Ref", reference)
                ' This reader is disposed at End Using before the item query runs, so only one
                ' reader is open on the connection at a time.
                Using rdr = Await cmd.ExecuteReaderRetryAsync(5, 250)
                    ' Only the first matching row is used, even if several rows match.
                    If Await rdr.ReadAsync() Then
                        ret = New ObjectResult(Of Bulletin)
                        ret.Result = New Bulletin() With {
                                    .Reference = reference,
                                    .Category = SafeItem(rdr, "Category", 0),
                                    .Title = SafeItem(rdr, "Title", Nothing),
                                    .BulletinType = SafeItem(rdr, "BulletinType", CType(0, Bulletin.BulletinTypeEnum)),
                                    .BulletinTime = SafeItem(rdr, "BulletinTime", 0),
                                    .CreatedDateUtc = CDate(SafeItem(rdr, "Created", Nothing)),
                                    .LastModifiedDateUtc = CDate(SafeItem(rdr, "LastModified", Nothing)),
                                    .UsedCount = SafeItem(rdr, "UsedCount", 0),
                                    .UsedHistory = SafeItem(rdr, "UsedHistory", Nothing),
                                    .MaxRecordingLength = SafeItem(rdr, "MaxRecordingLength", 0),
                                    .RecordingMediaId = CInt(Val(SafeItem(rdr, "RecordHDReference", "0"))),
                                    .PadList = SafeItem(rdr, "PadList", Nothing),
                                    .PostRecordingTasks = SafeItem(rdr, "PostRecordingTasks", Nothing),
                                    .PadPauses = SafeItem(rdr, "PadPauses", 0),
                                    .IsLocked = SafeItem(rdr, "Locked", False)}
                    Else
                        ' Returning here leaves the Using blocks, so the connection is closed
                        ' before the item query would run.
                        Return New ObjectResult(Of Bulletin)(Nothing, My.Resources.NewsResources.BulletinNotFoundText)
                    End If
                End Using
            End Using

            ' The ORDER BY [Position] clause means AppendItem receives items in ascending
            ' position.
            Using cmd2 As New SqlCommand("SELECT * FROM [BulletinItems] WHERE [BulletinReference] = @Ref ORDER BY [Position]", conn)
                cmd2.Parameters.AddWithValue("@Ref", reference)
                Using rdr2 = Await cmd2.ExecuteReaderRetryAsync(5, 250)
                    While Await rdr2.ReadAsync()
                        Dim bi As New BulletinItem With {
                            .Position = SafeItem(rdr2, "Position", 0),
                            .ReferenceTime = SafeItem(rdr2, "ReferenceTime", 0),
                            .AudioDuration = SafeItem(rdr2, "AudioDuration", 0),
                            .ItemType = SafeItem(rdr2, "ItemType", 0),
                            .IsLocked = SafeItem(rdr2, "Locked", False),
                            .BulletinAmends = SafeItem(rdr2, "BulletinAmends", Nothing),
                            .Reference = SafeItem(rdr2, "ItemReference", 0)}
                        ret.Result.AppendItem(bi)
                        ' The raw column value is compared with the enum. Only story or hot-take
                        ' items load extra data, and any other type leaves Item untouched.
                        Select Case rdr2.Item("ItemType")
                            Case NewsItemTypeEnum.Audio
                            Case NewsItemTypeEnum.StoryOrHotTake
                                bi.Item = Await ReadStoryInfoAsync(SafeItem(rdr2, "ItemReference", 0))
                            Case NewsItemTypeEnum.CommV
                        End Select
                    End While
                End Using
            End Using
        End Using

        ' ret is always set here, because the not-found branch has already returned.
        Return ret
    End Function

End Class

End Namespace
