' Exposes three SignalR hub methods that let a remote client query the news database: a bulletin
' search, the bulletin category list, and category icons keyed by category name. Each method runs
' the same sequence. A server-wide setting is checked first, then the caller's connection is found
' from its SignalR connection id, its last-message time is refreshed, and the request goes to that
' connection's news database object. Failures come back as result objects carrying a message or an
' exception rather than as thrown errors.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Extensions6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports GaldeLio.MyriadDatabaseCore6.News.Bulletins
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports Microsoft.AspNet.SignalR
Imports System.Net.Http
Imports GaldeLio.Common6.Remote
Imports GaldeLio.Common6.Utilities
Imports GaldeLio.IlmClient
Imports GaldeLio.MyriadCore6.Connections.MediaEngine.Services
Imports GaldeLio.MyriadDatabaseCore6.Bookings
Imports GaldeLio.MyriadDatabaseCore6.Media
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadMediaEngineCore6.FileSources
Imports GaldeLio.MyriadPlayoutCore6.Classes.BreakInsertion
Imports GaldeLio.MyriadPlayoutCore6.Plugging
Imports System.Threading.Tasks
Imports GaldeLio.MyriadDatabaseCore6.Utilities
Imports GaldeLio.MyriadMediaEngineCore6.Streams
Imports GaldeLio.MyriadNewsDatabaseCore6.GeneralModels
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadRemote6.Core.News
Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

    ''' <summary>
    ''' Searches the Myriad News Database for bulletins.
    ''' </summary>
    ''' <param name="params">The parameters to use to find bulletins.</param>
    ''' <returns>A list containing all bulletins of given search parameters.</returns>
    Public Async Function SearchNewsBulletins(params As SearchStoriesParams) As Task(Of INewsDatabase.SearchNewsBulletinsResults) Implements INewsSr.SearchNewsBulletins
        DebugEnterMethod()

        ' Checked outside the Try, so a disabled setting returns the not-configured message
        ' without looking up the connection or reporting an error. DebugExitMethod is called here
        ' because the Finally below is not reached on this path.
        If Not My.Application.RemoteEditServerSettings.UseNewsDatabase Then
            DebugExitMethod("News database access disabled")
            Return New INewsDatabase.SearchNewsBulletinsResults(Nothing, PlayoutStringResources.RESNotConfiguredToUseMyriadNewsDatabaseText)
        End If

        Try
            ' Context.ConnectionId identifies the calling client. An exception from this lookup or
            ' any later step lands in the Catch, which reports the couldn't-find-connection text
            ' whichever step failed.
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            ' Runs before the database check, so even a request that finds no open news database
            ' counts as activity on the connection.
            connection.UpdateMessageReceivedDate()

            ' A connection can exist with no news database open. This returns a message result
            ' instead of dereferencing Nothing, and Finally still runs on this return.
            If connection.MyriadNewsDatabase Is Nothing Then Return New INewsDatabase.SearchNewsBulletinsResults(Nothing, PlayoutStringResources.NoNewsDatabaseOpenText)

            ' Zero means the caller set no limit, so it is replaced in the caller's params object
            ' with the main database's remote search limit. For example, MaxResults 0 with a
            ' configured limit of 200 searches for at most 200 bulletins.
            If params.MaxResults = 0 Then params.MaxResults = connection.MyriadDatabase.DatabaseSettings.Remote.LimitSearchResultsCount

            ' Awaited inside the Try, so a faulted search task is also caught below.
            Return Await connection.MyriadNewsDatabase.SearchNewsBulletinsAsync(params)
        Catch ex As Exception
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
            ' The exception travels back inside the result, so the client gets a failure reply
            ' instead of a hub error.
            Return New INewsDatabase.SearchNewsBulletinsResults(ex)
        Finally
            DebugExitMethod()
        End Try

    End Function

    ''' <summary>
    ''' Reads a list of all Myriad News Database bulletin categories.
    ''' </summary>
    ''' <returns>A list of categories.</returns>
    Public Async Function ReadNewsBulletinCategories() As Task(Of ObjectResult(Of List(Of Category))) Implements INewsSr.ReadNewsBulletinCategories
        DebugEnterMethod()

        ' Same gate as the bulletin search, with the same early exit before any connection lookup.
        If Not My.Application.RemoteEditServerSettings.UseNewsDatabase Then
            DebugExitMethod("News database access disabled")
            Return New ObjectResult(Of List(Of Category))(Nothing, PlayoutStringResources.RESNotConfiguredToUseMyriadNewsDatabaseText)
        End If

        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            connection.UpdateMessageReceivedDate()

            If connection.MyriadNewsDatabase Is Nothing Then Return New ObjectResult(Of List(Of Category))(Nothing, PlayoutStringResources.NoNewsDatabaseOpenText)

            ' Unlike the search, no result-count limit is applied to the category list.
            Return Await connection.MyriadNewsDatabase.ReadBulletinCategoriesAsync()
        Catch ex As Exception
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of List(Of Category))(ex)
        Finally
            DebugExitMethod()
        End Try

    End Function

    ''' <summary>
    ''' Reads a list of icons for News categories.
    ''' </summary>
    ''' <returns>The category icons indexed by category name.</returns>
    Public Async Function GetNewsCategoryIcons() As Task(Of ObjectResult(Of Dictionary(Of String, Byte()))) Implements INewsSr.GetNewsCategoryIcons
        DebugEnterMethod()

        If Not My.Application.RemoteEditServerSettings.UseNewsDatabase Then
            DebugExitMethod("News database access disabled")
            Return New ObjectResult(Of Dictionary(Of String, Byte()))(Nothing, PlayoutStringResources.RESNotConfiguredToUseMyriadNewsDatabaseText)
        End If

        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            connection.UpdateMessageReceivedDate()

            If connection.MyriadNewsDatabase Is Nothing Then Return New ObjectResult(Of Dictionary(Of String, Byte()))(Nothing, PlayoutStringResources.NoNewsDatabaseOpenText)

            ' The icons are passed through as raw byte arrays keyed by category name, and nothing
            ' here inspects or converts them.
            Return Await connection.MyriadNewsDatabase.GetCategoryIcons()
        Catch ex As Exception
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of Dictionary(Of String, Byte()))(ex)
        Finally
            DebugExitMethod()
        End Try

    End Function

End Class
