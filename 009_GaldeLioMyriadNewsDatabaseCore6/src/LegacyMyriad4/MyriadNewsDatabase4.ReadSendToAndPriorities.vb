' Loads the news send-to locations and the story priority list from the database and caches each
' in a field of the shared MyriadNewsDatabase4 instance. Each method opens its own connection,
' reads every row of its table, and maps the columns onto objects. Each column read goes through
' SafeItem with a fallback value. Both methods return an ObjectResult that carries either the list
' or the caught exception. A failed read clears that method's cache to Nothing rather than keeping
' the previously loaded list.
Imports System.Data.SqlClient
Imports System.IO
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Database.Files
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Enums
Imports GaldeLio.MyriadDatabaseCore6.News.Media
Imports GaldeLio.MyriadDatabaseCore6.News.SendTo
Imports GaldeLio.MyriadDatabaseCore6.News.SnippetReplacements

Namespace LegacyMyriad4
Partial Public Class MyriadNewsDatabase4
    Implements INewsDatabase

    Friend Async Function ReadSendToLocationsAsync() As Task(Of ObjectResult(Of List(Of SendToLocation))) Implements INewsDatabase.ReadSendToLocationsAsync
        Dim Locations As New List(Of SendToLocation)
        Try
            Using SqlCn As SqlConnection = Await GetNewDbConnectionAsync()
                Using SqlCo As New SqlCommand("SELECT * FROM [SendTo]", SqlCn)
                    ' This reader uses the retrying ExecuteReaderRetryAsync, while
                    ' ReadStoryPrioritiesAsync calls plain ExecuteReaderAsync.
                    Using SqlDR As SqlDataReader = Await SqlCo.ExecuteReaderRetryAsync(5, 250)
                        Do While Await SqlDR.ReadAsync
                            Dim SendTo As New SendToLocation
                            ' The fallback is the serialisation of a newly constructed
                            ' AudioFormat, so a row without a usable FormatString ends up with the
                            ' default format.
                            SendTo.AudioFormat = New Multimedia6.AudioFormat With
                                {.LegacySerialisation = SafeItem(SqlDR, "FormatString", New Multimedia6.AudioFormat().LegacySerialisation)}
                            SendTo.ID = SafeItem(SqlDR, "Reference", 0)
                            SendTo.Description = SafeItem(SqlDR, "Description", Nothing)
                            SendTo.FilenameFormat = SafeItem(SqlDR, "FilenameFormat", Nothing)
                            SendTo.FilenamePrefix = SafeItem(SqlDR, "FilenamePrefix", Nothing)
                            SendTo.FilenameSuffix = SafeItem(SqlDR, "FilenameSuffix", Nothing)
                            SendTo.FilePath = SafeItem(SqlDR, "FilePath", Nothing)
                            SendTo.FileType = SafeItem(SqlDR, "FileType", SendToLocation.SendToFileTypeEnum.None)
                            SendTo.ItemType = SafeItem(SqlDR, "ItemType", NewsItemTypeEnum.None)
                            ' Objects loaded from the database start marked as unedited.
                            SendTo.IsEdited = False
                            ' Only CmsPublish locations get Settings. Every such row reads the
                            ' same CMSPublish.ini in the news folder, so they all receive settings
                            ' from one file.
                            Select Case SendTo.FileType
                                Case SendToLocation.SendToFileTypeEnum.CmsPublish
                                    Dim CPIni As String = Path.Combine(_FileLocations.News, "CMSPublish.ini")
                                    SendTo.Settings = SendToShared.ReadFromIni(CPIni)
                            End Select
                            Locations.Add(SendTo)
                        Loop
                    End Using
                End Using
            End Using
            ' The cache is replaced only after every row has been read, so a half-read list is
            ' never stored.
            _SendToLocations = Locations
        Catch Ex As Exception
            _SendToLocations = Nothing
            ' The exception is returned inside the result rather than rethrown.
            Return New ObjectResult(Of List(Of SendToLocation))(Ex)
        End Try
        ' The returned list is the same instance held in _SendToLocations, so changes made by the
        ' caller also change the cache.
        Return New ObjectResult(Of List(Of SendToLocation))(_SendToLocations)
    End Function

    Friend Async Function ReadStoryPrioritiesAsync() As Task(Of ObjectResult(Of List(Of Category))) Implements INewsDatabase.ReadStoryPrioritiesAsync
        Dim Priorities As New List(Of Category)
        Try
            Using SqlCn As SqlConnection = Await GetNewDbConnectionAsync()
                Using DT As New DataTable
                    ' Ordering by ItemNumber makes list position follow each priority's Reference
                    ' value.
                    Using SqlCo As New SqlCommand("SELECT * FROM [StoryPriorities] ORDER BY [ItemNumber]", SqlCn)
                        Using SqlDR As SqlDataReader = Await SqlCo.ExecuteReaderAsync
                            Do While Await SqlDR.ReadAsync
                                Priorities.Add(New Category With
                                                   {.Reference = SafeItem(SqlDR, "ItemNumber", 0),
                                                    .Description = SafeItem(SqlDR, "Description", Nothing),
                                                    .BackColour = SafeItem(SqlDR, "BackColour", &HFFFFFF)})
                            Loop
                        End Using
                    End Using
                End Using
            End Using
            _StoryPriorities = Priorities
        Catch Ex As Exception
            ' As with send-to locations, a failure clears the cached priorities and returns the
            ' exception.
            _StoryPriorities = Nothing
            Return New ObjectResult(Of List(Of Category))(Ex)
        End Try
        Return New ObjectResult(Of List(Of Category))(_StoryPriorities)
    End Function

End Class
End Namespace
