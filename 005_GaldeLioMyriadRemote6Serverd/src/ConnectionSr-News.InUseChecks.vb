Imports GaldeLio.Common6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IImporterGroupsSr

#Region "News Database"

    ''' <summary>
    ''' Checks to see if a News Story Category is in use by any records
    ''' </summary>
    ''' <param name="category">The Category to check</param>
    ''' <returns>Whether any story is using the category</returns>
    Public Async Function IsNewsStoryCategoryInUse(category As Integer) As Task(Of BooleanResult) Implements INewsSr6.IsNewsStoryCategoryInUse
        ___BRDebug.EnterMethod2()
        ' This gate sits outside the Try, so the Finally never runs from here and the exit must be
        ' logged explicitly. It also means no session lookup or received-date update happens while
        ' news access is disabled.
        If Not My.Application.RemoteEditServerSettings.UseNewsDatabase Then
            ___BRDebug.ExitMethod2("News database access disabled")
            Return New BooleanResult(False, PlayoutStringResources.RESNotConfiguredToUseMyriadNewsDatabaseText)
        End If

        Try
            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            remoteConnection.UpdateMessageReceivedDate()

            ' A session without an open news database gets its own message. Otherwise it would
            ' fall into the Catch and be reported with the connection error text.
            If remoteConnection.MyriadNewsDatabase Is Nothing Then
                Return New BooleanResult(False, PlayoutStringResources.NoNewsDatabaseOpenText)
            End If

            ' The database's result is passed back unchanged, including any failure it reports.
            Return Await remoteConnection.MyriadNewsDatabase.IsNewsCategoryInUseAsync(category)
        Catch ex As Exception
            ' Any exception, including a session that cannot be found, becomes a failed result
            ' carrying the exception rather than reaching the client.
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New BooleanResult(ex)
        Finally
            ___BRDebug.ExitMethod2()
        End Try
    End Function

    ''' <summary>
    ''' Checks to see if a News Story Priority is in use by any records
    ''' </summary>
    ''' <param name="priority">The Priority to check</param>
    ''' <returns>Whether any story is using the priority</returns>
    Public Async Function IsNewsStoryPriorityInUse(priority As Integer) As Task(Of BooleanResult) Implements INewsSr6.IsNewsStoryPriorityInUse
        ___BRDebug.EnterMethod2()
        ' Same gate and explicit exit logging as the category check, because the Finally is not
        ' reached from here.
        If Not My.Application.RemoteEditServerSettings.UseNewsDatabase Then
            ___BRDebug.ExitMethod2("News database access disabled")
            Return New BooleanResult(False, PlayoutStringResources.RESNotConfiguredToUseMyriadNewsDatabaseText)
        End If

        Try
            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            remoteConnection.UpdateMessageReceivedDate()

            If remoteConnection.MyriadNewsDatabase Is Nothing Then
                Return New BooleanResult(False, PlayoutStringResources.NoNewsDatabaseOpenText)
            End If

            Return Await remoteConnection.MyriadNewsDatabase.IsNewsPriorityInUseAsync(priority)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New BooleanResult(ex)
        Finally
            ___BRDebug.ExitMethod2()
        End Try

    End Function

    ''' <summary>
    ''' Checks to see if a News Bulletin Category is in use by any records
    ''' </summary>
    ''' <param name="category">The Category to check</param>
    ''' <returns>Whether any bulletin is using the category</returns>
    Public Async Function IsNewsBulletinCategoryInUse(category As Integer) As Task(Of BooleanResult) Implements INewsSr6.IsNewsBulletinCategoryInUse
        ___BRDebug.EnterMethod2()
        ' Same gate and explicit exit logging as the story checks, outside the Try.
        If Not My.Application.RemoteEditServerSettings.UseNewsDatabase Then
            ___BRDebug.ExitMethod2("News database access disabled")
            Return New BooleanResult(False, PlayoutStringResources.RESNotConfiguredToUseMyriadNewsDatabaseText)
        End If

        Try
            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            remoteConnection.UpdateMessageReceivedDate()

            ' Checked after the received-date update, so the session still counts as active when
            ' no news database is open.
            If remoteConnection.MyriadNewsDatabase Is Nothing Then
                Return New BooleanResult(False, PlayoutStringResources.NoNewsDatabaseOpenText)
            End If

            Return Await remoteConnection.MyriadNewsDatabase.IsBulletinCategoryInUseAsync(category)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New BooleanResult(ex)
        Finally
            ___BRDebug.ExitMethod2()
        End Try

    End Function

#End Region


End Class
