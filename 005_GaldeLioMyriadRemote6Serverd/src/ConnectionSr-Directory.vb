' Implements two remote-directory calls on the hub, both concerned with user contacts. Each call
' finds the caller's RemoteConnection from the SignalR connection id and marks it as active. It
' then applies the same four gates in order: a station is selected, the station has the remote
' directory management feature, a user with directory permissions is logged in, and that user may
' edit users anywhere. A failed gate returns an ObjectResult with no value and a localised
' message. GetNewContact hands back a blank contact, while ReadContact loads an existing one from
' the connection's directory database.
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core

Partial Public Class ConnectionSr

#Region "Users"

  ''' <summary>Make a new user and get an empty structure to create</summary>
  Public Async Function GetNewContact() As Task(Of ObjectResult(Of Contact))
    ' connStruct records the reason for each early return through AppendData, so the debug trace
    ' shows which gate stopped the call.
    Using connStruct As New DebugFunc()
      Try
        Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
        remoteConnection.UpdateMessageReceivedDate()
        ' A negative StationId means no station is selected yet. This gate comes first, so the
        ' permission checks below never run without a station.
        If (remoteConnection.StationId < 0) Then
          connStruct.AppendData(DatabaseResources.NoStationSelectedText)
          Return New ObjectResult(Of Contact)(Nothing, DatabaseResources.NoStationSelectedText)
        End If

        If Not remoteConnection.CanRemoteManageDirectory Then
          connStruct.AppendData("Does not have Manage Directory feature")
          Return New ObjectResult(Of Contact)(Nothing, RESStringResources.StationNotEnabledForRemoteDirectoryManagementText)
        End If

        ' A null MyriadUser, or a user without DirectoryPermissions, counts as not logged in.
        ' OrElse stops evaluation once the database is missing. A MyriadUser that is not a Contact
        ' makes CType throw, and that exception is caught at the outer Catch.
        If remoteConnection.DirectoryDatabase Is Nothing OrElse CType(remoteConnection.MyriadUser, Contact)?.DirectoryPermissions Is Nothing Then
          Await Task.CompletedTask
          connStruct.AppendData("Not logged in")
          Return New ObjectResult(Of Contact)(Nothing, GeneralResources.NotLoggedInText)
        End If

        ' Dereferencing DirectoryPermissions directly is safe here because the previous gate
        ' already returned when it was Nothing.
        If Not CType(remoteConnection.MyriadUser, Contact).DirectoryPermissions.CanEditUsersAnywhere Then
          connStruct.AppendData("Doesn't have CanEditUsersAnywhere permissions")
          Return New ObjectResult(Of Contact)(Nothing, PlayoutStringResources.DontHaveCorrectPermissionsToEditUsersRemotelyText)
        End If

        ' The contact is only built in memory and not saved here. Only AllowLogin is preset; every
        ' other field keeps its default for the client to fill in.
        Dim newContact As New Contact With {.AllowLogin = True}

        Return New ObjectResult(Of Contact)(newContact)
      Catch ex As Exception
        ' Any unexpected exception, including failure to find the connection, is reported and then
        ' returned wrapped in the result rather than thrown to the client.
        ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
        Return New ObjectResult(Of Contact)(ex)
      End Try
    End Using
  End Function

  Public Async Function ReadContact(contactReference As Integer) As Task(Of ObjectResult(Of Contact))
    Using connStruct As New DebugFunc()
      Try
        Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
        remoteConnection.UpdateMessageReceivedDate()
        If (remoteConnection.StationId < 0) Then
          connStruct.AppendData(DatabaseResources.NoStationSelectedText)
          Return New ObjectResult(Of Contact)(Nothing, DatabaseResources.NoStationSelectedText)
        End If

        If Not remoteConnection.CanRemoteManageDirectory Then
          connStruct.AppendData("Does not have Manage Directory feature")
          Return New ObjectResult(Of Contact)(Nothing, RESStringResources.StationNotEnabledForRemoteDirectoryManagementText)
        End If

        If remoteConnection.DirectoryDatabase Is Nothing OrElse CType(remoteConnection.MyriadUser, Contact)?.DirectoryPermissions Is Nothing Then
          connStruct.AppendData("Not logged in")
          Return New ObjectResult(Of Contact)(Nothing, GeneralResources.NotLoggedInText)
        End If

        If Not CType(remoteConnection.MyriadUser, Contact).DirectoryPermissions.CanEditUsersAnywhere Then
          connStruct.AppendData("Doesn't have CanEditUsersAnywhere permissions")
          Return New ObjectResult(Of Contact)(Nothing, PlayoutStringResources.DontHaveCorrectPermissionsToEditUsersRemotelyText)
        End If

        ' The read is logged against the connection before the database is touched, so an attempt
        ' appears in the log even if it fails.
        remoteConnection.AddToLog(String.Format(PlayoutStringResources.ReadingContactValueText, contactReference))

        ' Database read failures are returned to the caller without ReportError, unlike the outer
        ' handler.
        Try
          Dim foundContact = Await remoteConnection.DirectoryDatabase.ReadContactAsync(contactReference, True)
          Return New ObjectResult(Of Contact)(foundContact)
        Catch ex As Exception
          Return New ObjectResult(Of Contact)(ex)
        End Try
      Catch ex As Exception
        ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
        Return New ObjectResult(Of Contact)(ex)
      End Try
    End Using
  End Function


#End Region


End Class
