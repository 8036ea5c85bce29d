' Returns the image attachment details for one news story to a remote client. The method checks
' the caller's connection, its news access and whether a news database is open, in that order,
' before asking that database for the story's attachments.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadPlayoutCore6
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.MyriadMediaEngineCore6

Partial Public Class ConnectionSr

    Public Async Function ReadNewsStoryImageAttachmentInfos(storyReference As Integer) As Task(Of ObjectResult(Of List(Of String))) Implements INewsSr.ReadNewsStoryImageAttachmentInfos

        Const THISPROCEDURENAME = NameOf(ReadNewsStoryImageAttachmentInfos)
        BRDebug.EnterMethod()

        Try

            ' If the connection lookup fails here, the exception goes to the general Catch and is
            ' reported with the "couldn't find connection" text.
            Dim remote = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remote.UpdateMessageReceivedDate()

            ' Each guard returns Nothing as the value, along with a message that says which check
            ' failed.
            If Not remote.CanRemoteAccessMyriadNews Then
                BRDebug.Append("Does not have Myriad News feature")
                Return New ObjectResult(Of List(Of String))(Nothing, RESStringResources.StationNotEnabledForRemoteMyriadNewsAccessText)
            End If

            If remote.MyriadNewsDatabase Is Nothing Then
                Return New ObjectResult(Of List(Of String))(Nothing, PlayoutStringResources.NoNewsDatabaseOpenText)
            End If

            ' The database layer's ObjectResult is passed back unchanged.
            Return Await remote.MyriadNewsDatabase.ReadStoryImageAttachmentInfosAsync(storyReference)

        Catch ex As Exception
            BRDebug.ReportError(RESStringResources.CouldntFindConnectionErrorText, ex)
            ' On an exception the client gets an empty list together with the exception, not
            ' Nothing.
            Return New ObjectResult(Of List(Of String))(New List(Of String), ex)
        Finally
            BRDebug.ExitMethod()

        End Try

    End Function


End Class
