' Reads news configuration from the SQL database into objects: send-to output locations,
' Twitter/RSS feed entries for one feed type and source, and bulletin categories. Each reader
' opens a connection from the shared connection settings, runs its query through
' ExecuteReaderRetryAsync and maps each row into a new list item. Errors are appended to
' _DebugText. The send-to reader wraps its outcome in an ObjectResult, while the feed reader
' returns a plain list.
Imports System.Data.SqlClient
Imports System.Xml.Serialization

Imports GaldeLio.Common6
Imports GaldeLio.Common6.DatabaseMethods
Imports GaldeLio.MyriadDatabaseCore6.Database

Namespace Database
Partial Public Class NewsDatabase
    Implements System.ComponentModel.INotifyPropertyChanged
    Implements GaldeLio.MyriadDatabaseCore6.News.Database.INewsDatabase

    Public Async Function ReadSendToLocationsAsync() As Task(Of ObjectResult(Of List(Of Global.GaldeLio.MyriadDatabaseCore6.News.SendTo.SendToLocation))) Implements News.Database.INewsDatabase.ReadSendToLocationsAsync
        Dim results As New List(Of Global.GaldeLio.MyriadDatabaseCore6.News.SendTo.SendToLocation)
        Try

            ' The second argument is fixed to True here, whereas ReadTwitterRssFeedsAsync passes
            ' through the caller's silentMode.
            Using connection = Await SharedSettings.FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(_DatabaseName, True)
                Using command As New SqlCommand("SELECT * FROM [SendTo]", connection)
                    Using dr = Await command.ExecuteReaderRetryAsync(5, 250)
                        Do While Await dr.ReadAsync
                            Dim item As New Global.GaldeLio.MyriadDatabaseCore6.News.SendTo.SendToLocation

                            Dim flags As New Global.GaldeLio.Multimedia6.AudioFormat
                            ' Appending "" turns a NULL column into an empty string, because VB
                            ' concatenation treats DBNull as empty.
                            flags.LegacySerialisation = dr.Item("FormatString") & ""
                            item.AudioFormat = flags

                            ' Reference, FileType and ItemType have no NULL guard, so a NULL in
                            ' any of them throws here and fails the whole read through the Catch
                            ' below.
                            item.ID = dr.Item("Reference")
                            item.Description = dr.Item("Description") & ""
                            item.FilenameFormat = dr.Item("FilenameFormat") & ""
                            item.FilenamePrefix = dr.Item("FilenamePrefix") & ""
                            item.FilenameSuffix = dr.Item("FilenameSuffix") & ""
                            item.FilePath = dr.Item("FilePath") & ""
                            item.FileType = dr.Item("FileType")
                            item.ItemType = dr.Item("ItemType")

                            ' Only CMS locations get Settings. They are loaded from CMSPublish.ini
                            ' in the News folder, and the file is read again for every CMS row.
                            Select Case item.FileType
                                Case Global.GaldeLio.MyriadDatabaseCore6.News.SendTo.SendToLocation.SendToFileTypeEnum.CMS
                                    Dim iniLocation = IO.Path.Combine(_FileLocations.News, "CMSPublish.ini")
                                    item.Settings = Global.GaldeLio.MyriadDatabaseCore6.News.SendTo.SendToShared.ReadFromIni(iniLocation)

                            End Select
                            results.Add(item)
                        Loop
                    End Using
                End Using
            End Using
        Catch ex As Exception
            _DebugText &= "Failed to read SendTo locations:" & ex.Message & vbNewLine
            ' On failure the rows already read are discarded, and the caller gets an ObjectResult
            ' that carries the exception instead of a list.
            Return New ObjectResult(Of List(Of Global.GaldeLio.MyriadDatabaseCore6.News.SendTo.SendToLocation))(ex)
        Finally

        End Try
        Return New ObjectResult(Of List(Of Global.GaldeLio.MyriadDatabaseCore6.News.SendTo.SendToLocation))(results)
    End Function

    Public Async Function ReadTwitterRssFeedsAsync(type As Capture.TwitterRssInfo.FeedTypeEnum,
                                                    sourceId As Integer,
                                                   silentMode As Boolean) As Task(Of List(Of Capture.TwitterRssInfo))
        Dim results As New List(Of Capture.TwitterRssInfo)
        Try
            Using connection = Await SharedSettings.FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(_DatabaseName, silentMode)
                ' Both filters are bound as parameters, and the enum is sent as its integer value.
                Dim sql As String = "SELECT * FROM [TwitterRssFeeds] WHERE [FeedType] = @FeedType And [SourceId] = @SourceId"
                Using command As New SqlCommand(sql, connection)
                    command.Parameters.AddWithValue("@FeedType", CInt(type))
                    command.Parameters.AddWithValue("@SourceId", sourceId)
                    Using dr = Await command.ExecuteReaderRetryAsync(5, 250)
                        Do While Await dr.ReadAsync
                            Dim item As New Capture.TwitterRssInfo

                            ' Each SafeItem call names the column and passes the value used in its
                            ' place, such as 0, False, "" or Nothing.
                            item.Reference = SafeItem(Of Integer)(dr, "Reference", 0)
                            ' FeedType comes from the argument rather than the row, because the
                            ' WHERE clause already restricts rows to that type.
                            item.FeedType = type
                            item.Priority = SafeItem(Of Integer)(dr, "Priority", 0)
                            item.Category = SafeItem(Of Integer)(dr, "Category", 0)
                            item.CaptureImages = SafeItem(Of Boolean)(dr, "CaptureImages", False)
                            item.SourceUri = SafeItem(dr, "Source", "")
                            item.LastRetrievalDateUtc = SafeItem(Of DateTime)(dr, "LastRetrievalUtc", Nothing)
                            item.LastValue = SafeItem(dr, "LastValue", "")

                            'Ensure the isEdited flag is not set, as this is being updated from the database
                            item.IsEdited = False

                            results.Add(item)
                        Loop
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' The exception is swallowed, so the method returns whatever rows were added before
            ' the failure. A failed read can therefore look the same as an empty result to the
            ' caller.
            _DebugText &= ex.Message & vbNewLine

        Finally

        End Try
        Return results
    End Function

    Public Async Function ReadBulletinCategoriesAsync() As Task(Of ObjectResult(Of List(Of Global.GaldeLio.MyriadDatabaseCore6.News.Database.Category))) Implements News.Database.INewsDatabase.ReadBulletinCategoriesAsync
        ' Bulletin categories are the Bulletin case of the general category reader, which keeps
        ' the query logic in one place.
        Return Await ReadCategoriesAsync(CategoryTypeEnum.Bulletin)
    End Function
End Class
End Namespace
