' Exposes the news database's bulletin categories, story priorities, send-to locations and send-to
' location images to remote clients through SignalR hub calls. Each call finds the caller's
' session from the hub connection id, marks it as recently active, and checks that the session has
' a news database open. It then hands the request to that database and returns the database's
' result unchanged. Every failure comes back to the client inside the ObjectResult, as a message
' or an exception, rather than being thrown. Each EnterMethod2 is paired with an ExitMethod2 on
' every path out of the method.
Imports System.Runtime.CompilerServices
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.SendTo
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.ICoreSr.Service
Imports GaldeLio.MyriadRemote6.Core.News


Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements INewsSr,
        INewsSr6

	'We need the duplicate interface to allow GetBulletinCategories, etc, to be called by both clients and MyriadNewsDatabaseFactory.Open so we can use them to check whether Stories.BulletinId and MosActiveStoryClassifications.Classification are Valid

#Region "INewsSr (clients)"

	''' <summary>
	''' All the bulletin codes known by the database  - for use from remote client.
	''' Also used internally by server
	''' </summary>
	Public Async Function GetNewsBulletinCategories() As Task(Of ObjectResult(Of List(Of Category))) Implements INewsSr.GetNewsBulletinCategories
		' Awaiting the completed task gives the Async method an await point, but all the remaining
		' work runs synchronously.
		Await Task.CompletedTask
		EnterMethod2(DebugMode.RemoteEditServer, "")

		' This check sits before the Try, so its early return must call ExitMethod2 itself; the
		' Finally below only covers returns from inside the Try.
		If Not My.Application.RemoteEditServerSettings.UseNewsDatabase Then
			ExitMethod2(DebugMode.RemoteEditServer, "News database access disabled")
			Return New ObjectResult(Of List(Of Category))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RESNotConfiguredToUseMyriadNewsDatabaseText)
		End If

		Try

			' The SignalR connection id picks out this client's session, and any failure to find
			' it lands in the Catch.
			Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			' The session is marked active before any result is returned, including the not-open
			' result below.
			connection.UpdateMessageReceivedDate()

			' If the session has no news database open, the client gets no list and a message,
			' rather than an exception.
			If connection.MyriadNewsDatabase Is Nothing Then Return New ObjectResult(Of List(Of Category))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoNewsDatabaseOpenText)

			Return connection.MyriadNewsDatabase.GetBulletinCategories()

		Catch ex As Exception
			' Exceptions from the session lookup and from the database call are both logged with
			' the connection-not-found text and returned to the client inside the result.
			ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
			Return New ObjectResult(Of List(Of Category))(ex)
		Finally
			' This runs on every exit from the Try, early returns included, and balances
			' EnterMethod2.
			ExitMethod2(DebugMode.RemoteEditServer, "")
		End Try

	End Function

	''' <summary>
	''' All the story priorities known by the database  - for use by remote clients
	''' Also used internally by server
	''' </summary>
	Public Async Function GetNewsStoryPriorities() As Task(Of ObjectResult(Of List(Of Category))) Implements INewsSr.GetNewsStoryPriorities
		' Follows the same steps as GetNewsBulletinCategories and differs only in asking the
		' database for story priorities.
		Await Task.CompletedTask
		EnterMethod2(DebugMode.RemoteEditServer, "")

		If Not My.Application.RemoteEditServerSettings.UseNewsDatabase Then
			ExitMethod2(DebugMode.RemoteEditServer, "News database access disabled")
			Return New ObjectResult(Of List(Of Category))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RESNotConfiguredToUseMyriadNewsDatabaseText)
		End If

		Try

			Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			connection.UpdateMessageReceivedDate()

			If connection.MyriadNewsDatabase Is Nothing Then Return New ObjectResult(Of List(Of Category))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoNewsDatabaseOpenText)

			Return connection.MyriadNewsDatabase.GetStoryPriorities()

		Catch ex As Exception
			ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
			Return New ObjectResult(Of List(Of Category))(ex)
		Finally
			ExitMethod2(DebugMode.RemoteEditServer, "")
		End Try

	End Function

	''' <summary>
	''' All the possible MOS sendTos locations for this database 
	''' </summary>
	Public Async Function GetNewsSendToLocations() As Task(Of ObjectResult(Of List(Of SendToLocation))) Implements INewsSr.GetNewsSendToLocations
		' Follows the same steps again and asks the database for its send-to locations.
		Await Task.CompletedTask
		EnterMethod2(DebugMode.RemoteEditServer, "")

		If Not My.Application.RemoteEditServerSettings.UseNewsDatabase Then
			ExitMethod2(DebugMode.RemoteEditServer, "News database access disabled")
			Return New ObjectResult(Of List(Of SendToLocation))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RESNotConfiguredToUseMyriadNewsDatabaseText)
		End If

		Try

			Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			connection.UpdateMessageReceivedDate()

			If connection.MyriadNewsDatabase Is Nothing Then Return New ObjectResult(Of List(Of SendToLocation))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoNewsDatabaseOpenText)

			Return connection.MyriadNewsDatabase.GetSendToLocations()

		Catch ex As Exception
			ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
			Return New ObjectResult(Of List(Of SendToLocation))(ex)
		Finally
			ExitMethod2(DebugMode.RemoteEditServer, "")
		End Try

	End Function

	''' <summary>
	''' Unlike the three methods above, this one is gated by the session's CanRemoteAccessMyriadNews
	''' flag rather than the server-wide UseNewsDatabase setting, and it really awaits the database
	''' read. Every failure path returns an empty byte array instead of Nothing, together with a
	''' message or exception.
	''' </summary>
	Public Async Function ReadNewsSendToLocationImage(ByVal sendToLocationId As Integer) As Task(Of ObjectResult(Of Byte())) Implements INewsSr.ReadNewsSendToLocationImage
		EnterMethod2(DebugMode.RemoteEditServer, "")

		Try

			Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			connection.UpdateMessageReceivedDate()

			' This check is inside the Try, so the Finally already calls ExitMethod2 for this
			' return.
			If Not connection.CanRemoteAccessMyriadNews Then
				Append("Does not have Myriad News feature", DebugMode.RemoteEditServer, DebugIndent.None)
				Return New ObjectResult(Of Byte())(Array.Empty(Of Byte)(), MyriadRemote6.Core.My.Resources.RESStringResources.StationNotEnabledForRemoteMyriadNewsAccessText)
			End If

			If connection.MyriadNewsDatabase Is Nothing Then Return New ObjectResult(Of Byte())(Array.Empty(Of Byte)(), MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoNewsDatabaseOpenText)

			Return Await connection.MyriadNewsDatabase.ReadSendToLocationImageAsync(sendToLocationId)

		Catch ex As Exception
			' The array is still empty here, so the client can read the image data without first
			' checking for Nothing.
			ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
			Return New ObjectResult(Of Byte())(Array.Empty(Of Byte)(), ex)
		Finally
			ExitMethod2(DebugMode.RemoteEditServer, "")
		End Try

	End Function

#End Region


#Region "INewsSr6 (servers)"



#End Region

End Class
