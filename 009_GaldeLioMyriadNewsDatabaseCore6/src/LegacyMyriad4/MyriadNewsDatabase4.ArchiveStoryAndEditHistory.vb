' Archives a news story: it re-reads the story, sets its category to Archive, moves qualifying
' media attachments into the archive audio range, writes the story back and adds an edit-history
' row. The public AddToEditHistoryAsync opens its own connection and hands off to a private
' overload that takes an open connection, and ArchiveStoryAsync calls that overload directly.
' Failures, including exceptions, come back as BooleanResult values rather than being thrown.
Option Strict On

Imports System.ComponentModel
Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Enums
Imports GaldeLio.MyriadDatabaseCore6.News.Settings
Imports GaldeLio.MyriadDatabaseCore6.News.Stories.MovieDb
Imports GaldeLio.MyriadDatabaseCore6.News.Stories.MovieDb.Enums
Imports GaldeLio.MyriadDatabaseCore6.News.Stories.Movies
Imports GaldeLio.MyriadDatabaseCore6.News.Stories.Movies.Enums
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadDatabaseCore6.News.TextTemplates
Imports Prism.Mvvm
Imports System.Data.SqlClient

Namespace LegacyMyriad4

Partial Public Class MyriadNewsDatabase4

    Implements INewsSr6, INewsDatabase, INotifyPropertyChanged


    Public Async Function ArchiveStoryAsync(reference As Integer) As Task(Of BooleanResult) Implements INewsDatabase.ArchiveStoryAsync

    ___BRDebug.EnterMethod2(, $"Reference: {reference}")

    'first check that reference is valid
    If reference <= 0 Then
        ___BRDebug.ExitMethod2(, "Invalid Story reference")
        Return New BooleanResult(False, My.Resources.NewsResources.InvalidStoryReferenceErrorText)
    End If

' Set to True before each early return that has already logged its own exit, so the Finally block
' logs the exit only when no other exit was logged.
Dim traceExited As Boolean = False

Try

    Dim storyResult = Await ReadStoryAsync(reference)
    ' A Nothing read result and a result holding no story are both treated as failure, and the
    ' read result is wrapped so its error is passed on.
    If storyResult?.Result Is Nothing Then
        ___BRDebug.ExitMethod2(, "Failed to read story from database")
        traceExited = True
        Return New BooleanResult(storyResult)
    End If


    ' An already archived story returns success without a write or a new history row, so repeat
    ' calls add nothing.
    If storyResult.Result.Category = StoryCategoryEnum.Archive Then
        ___BRDebug.ExitMethod2(, "Already in Archive Category")
        traceExited = True
        Return New BooleanResult(True)
    End If
    ' The change is only in memory until WriteStoryAsync saves it.
    storyResult.Result.Category = StoryCategoryEnum.Archive


    Using conn = Await GetNewDbConnectionAsync()

        If storyResult?.Result?.MediaAttachments IsNot Nothing AndAlso
            storyResult.Result.MediaAttachments.Count > 0 Then

            Dim storageId As Integer
            For Each sma As StoryMediaAttachment In storyResult.Result.MediaAttachments

                ' Only attachments for which CanAutoAlterAudio returns True are moved; a Nothing
                ' result counts as not allowed.
                If CanAutoAlterAudio(sma.MediaId)?.Result = True Then
                    storageId = _MyriadDatabase.Media.ReadFirstAvailableId(_DatabaseSettings.ArchiveAudioRangeStart, True)
                    ' If the first free id lies outside the archive start to end range, this
                    ' attachment stays where it is and the loop moves on.
                    If Not IsInRange(storageId, _DatabaseSettings.ArchiveAudioRangeStart, _DatabaseSettings.ArchiveAudioRangeEnd) Then Continue For

                    If Await _MyriadDatabase.Media.MoveItemAsync(sma.MediaId, storageId, Nothing, True) Then

                        ' The id is changed only after a successful move, so the saved story
                        ' points to where the media now is.
                        sma.MediaId = storageId
                    End If
                End If

            Next
        End If

        Dim writeResult = Await WriteStoryAsync(storyResult.Result, False)
        If writeResult.Result = 0 Then
            ___BRDebug.ExitMethod("Failed to move story's audio")
            traceExited = True
            Return New BooleanResult(writeResult)
        End If

        ' This reuses the open connection, and the returned result is not inspected.
        Await AddToEditHistoryAsync(conn, NewsItemTypeEnum.Story, reference, Date.UtcNow, My.Resources.NewsResources.StoryArchivedText)

    End Using

    Return New BooleanResult(True)

Catch ex As Exception

    ' The Finally block still logs the exit for this path.
    Return New BooleanResult(ex)

Finally

    If Not traceExited Then ___BRDebug.ExitMethod2()

End Try

End Function

    Public Async Function AddToEditHistoryAsync(itemType As NewsItemTypeEnum,
        reference As Integer, historyDateUtc As Date, notes As String) As Task(Of BooleanResult) Implements INewsDatabase.AddToEditHistoryAsync


        Try


            Using conn = Await GetNewDbConnectionAsync()

                ' The connection is disposed only after the awaited insert finishes.
                Return Await AddToEditHistoryAsync(conn, itemType, reference,
                                                   historyDateUtc, notes)

            End Using


        Catch ex As Exception

            Return New BooleanResult(False, ex)

        End Try

    End Function

    Private Async Function AddToEditHistoryAsync(conn As SqlConnection,
        itemType As NewsItemTypeEnum, reference As Integer,
        historyDateUtc As Date, notes As String) As Task(Of BooleanResult)


        Try


            Using cmd As New SqlCommand("INSERT INTO [EditHistory] ([ItemType]," &
                "[ItemReference],[ActionDate],[LoginName],[ComputerName],[Notes]) " &
                "VALUES (@ItemType,@ItemReference,@ActionDate,@LoginName,@ComputerName,@Notes)", conn)

                With cmd.Parameters

                    ' AddWithValue infers the parameter type from each value, so the enum is sent
                    ' as its underlying integer.
                    .AddWithValue("@ItemType", itemType)
                    .AddWithValue("@ItemReference", reference)
                    .AddWithValue("@ActionDate", historyDateUtc)
                    ' If CurrentUser is not a Contact, the cast throws, and if it is Nothing the
                    ' member access throws. Either way the Catch turns it into a failed result.
                    .AddWithValue("@LoginName", CType(CurrentUser, Contact).LoginName)

                    .AddWithValue("@ComputerName", My.Computer.Name.ToUpper)

                    .AddWithValue("@Notes", notes)

                End With

                Await cmd.ExecuteNonQueryRetryAsync(5, 250)

            End Using

            Return New BooleanResult(True)


        Catch ex As Exception

            Return New BooleanResult(False, ex)

        End Try

    End Function

End Class

End Namespace
