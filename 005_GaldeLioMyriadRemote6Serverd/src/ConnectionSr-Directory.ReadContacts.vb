' Hub methods that let a remote client read directory contacts: one contact by Guid, one by login
' name, or a filtered list. Each method looks up the caller's RemoteConnection from the SignalR
' connection id and marks it as having just received a message. It then applies the same gates in
' order: a station must be selected, the station must allow remote directory management, and both
' a directory database and the user's directory permissions must exist. A failed gate returns an
' ObjectResult with no value and a localised message. Exceptions from the database read are
' wrapped in the result without being reported, while earlier exceptions are reported under the
' couldn't-find-connection text and then wrapped.
Option Strict On
Option Explicit On

Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadMediaEngineCore6.AppLogItemStruct
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

#Region "Directory"

#Region "Read Contact from Server (using Contact object as command parameters)"

    ''' <summary>
    ''' Resolves a single contact by its Guid once every gate has passed; the value is whatever
    ''' ReadContactAsync returns.
    ''' </summary>
    Public Async Function ReadContactByGuid(contactGuid As Guid) As Task(Of ObjectResult(Of Contact)) Implements IDirectorySr.ReadContactByGuid
        ___BRDebug.EnterMethod2(DebugMode.Server, "")

        Try
            ' If the lookup throws, or returns Nothing so that the next line raises a
            ' NullReferenceException, control goes to the outer Catch.
            Dim cn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            cn.UpdateMessageReceivedDate()
            ' Only negative ids count as no station, so a station id of 0 passes this gate.
            If cn.StationId < 0 Then
                ___BRDebug.Append(DatabaseResources.NoStationSelectedText, DebugMode.Server, DebugIndent.None)
                Return New ObjectResult(Of Contact)(Nothing, DatabaseResources.NoStationSelectedText)
            End If

            If Not cn.CanRemoteManageDirectory Then
                ___BRDebug.Append("Does not have Manage Directory feature", DebugMode.Server, DebugIndent.None)
                Return New ObjectResult(Of Contact)(Nothing, RESStringResources.StationNotEnabledForRemoteDirectoryManagementText)
            End If

            ' With ?. a missing MyriadUser makes the whole right-hand side Nothing, so it is
            ' treated as not logged in rather than throwing; OrElse skips it when the database is
            ' already missing.
            If cn.DirectoryDatabase Is Nothing OrElse cn.MyriadUser?.DirectoryPermissions Is Nothing Then
                ___BRDebug.Append("Not logged in", DebugMode.Server, DebugIndent.None)

                Return New ObjectResult(Of Contact)(Nothing, Localisation.My.Resources.GeneralResources.NotLoggedInText)
            End If

            cn.AddToLog(String.Format(PlayoutStringResources.ReadingContactsByGuidValueText, contactGuid.ToString), SourceTypeEnum.Remote, LoggingLevelEnum.Normal)

            ' This inner Try keeps database failures apart from connection failures, so read
            ' errors reach the client without being passed to ReportError.
            Try
                Dim contact As Contact = Await cn.DirectoryDatabase.ReadContactAsync(contactGuid, True)

                Return New ObjectResult(Of Contact)(contact)
            Catch ex As Exception
                Return New ObjectResult(Of Contact)(ex)
            End Try
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of Contact)(ex)
        Finally
            ' Finally writes the exit trace on every path, including the early gate returns above.
            ___BRDebug.ExitMethod2(DebugMode.Server, "")
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Same gate sequence as ReadContactByGuid, but the contact is looked up by login name.
    ''' </summary>
    Public Async Function ReadContactByLoginName(loginName As String) As Task(Of ObjectResult(Of Contact)) Implements IDirectorySr.ReadContactByLoginName
        ___BRDebug.EnterMethod2(DebugMode.Server, "")

        Try
            Dim cn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            cn.UpdateMessageReceivedDate()
            If cn.StationId < 0 Then
                ___BRDebug.Append(DatabaseResources.NoStationSelectedText, DebugMode.Server, DebugIndent.None)
                Return New ObjectResult(Of Contact)(Nothing, DatabaseResources.NoStationSelectedText)
            End If

            If Not cn.CanRemoteManageDirectory Then
                ___BRDebug.Append("Does not have Manage Directory feature", DebugMode.Server, DebugIndent.None)
                Return New ObjectResult(Of Contact)(Nothing, RESStringResources.StationNotEnabledForRemoteDirectoryManagementText)
            End If

            If cn.DirectoryDatabase Is Nothing OrElse cn.MyriadUser?.DirectoryPermissions Is Nothing Then
                ___BRDebug.Append("Not logged in", DebugMode.Server, DebugIndent.None)

                Return New ObjectResult(Of Contact)(Nothing, Localisation.My.Resources.GeneralResources.NotLoggedInText)
            End If

            ' The login name goes into the log unchanged; a Nothing value formats as an empty
            ' string.
            cn.AddToLog(String.Format(PlayoutStringResources.ReadingContactsByLoginNameValueText, loginName), SourceTypeEnum.Remote, LoggingLevelEnum.Normal)

            Try
                Dim contact As Contact = Await cn.DirectoryDatabase.ReadContactByLoginNameAsync(loginName, True)

                Return New ObjectResult(Of Contact)(contact)
            Catch ex As Exception
                Return New ObjectResult(Of Contact)(ex)
            End Try
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of Contact)(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Server, "")
        End Try
    End Function

    ''' <summary>
    ''' Lists contacts matching the client's search options. Unlike the single-contact reads, it
    ''' also rejects null params and requires the CanEditUsersAnywhere permission.
    ''' </summary>
    Public Async Function ReadContacts(params As IConnectionBase.ReadContactsParams) As Task(Of ObjectResult(Of List(Of FilteredContact))) Implements IDirectorySr.ReadContacts
        ___BRDebug.EnterMethod2(DebugMode.Server, "")

        ' This check sits outside the Try, so Finally will not run for it; that is why ExitMethod2
        ' is called explicitly before returning.
        If params Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Server, "No params supplied")
            Return New ObjectResult(Of List(Of FilteredContact))(Nothing, CommandResources.ParamsWereNotSuppliedText)
        End If

        Try
            Dim cn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            cn.UpdateMessageReceivedDate()
            If cn.StationId < 0 Then
                ___BRDebug.Append(DatabaseResources.NoStationSelectedText, DebugMode.Server, DebugIndent.None)
                Return New ObjectResult(Of List(Of FilteredContact))(Nothing, DatabaseResources.NoStationSelectedText)
            End If

            If Not cn.CanRemoteManageDirectory Then
                ___BRDebug.Append("Does not have Manage Directory feature", DebugMode.Server, DebugIndent.None)
                Return New ObjectResult(Of List(Of FilteredContact))(Nothing, RESStringResources.StationNotEnabledForRemoteDirectoryManagementText)
            End If

            If cn.DirectoryDatabase Is Nothing OrElse cn.MyriadUser?.DirectoryPermissions Is Nothing Then
                ___BRDebug.Append("Not logged in", DebugMode.Server, DebugIndent.None)

                Return New ObjectResult(Of List(Of FilteredContact))(Nothing, Localisation.My.Resources.GeneralResources.NotLoggedInText)
            End If

            ' Dereferencing DirectoryPermissions is safe here only because the check at 125 has
            ' already rejected a Nothing user or permissions object.
            If Not cn.MyriadUser.DirectoryPermissions.CanEditUsersAnywhere Then
                ___BRDebug.Append("Doesn't have CanEditUsersAnywhere permissions", DebugMode.Server, DebugIndent.None)

                Return New ObjectResult(Of List(Of FilteredContact))(Nothing, PlayoutStringResources.DontHaveCorrectPermissionsToEditUsersRemotelyText)
            End If

            cn.AddToLog(PlayoutStringResources.ReadingContactsText, SourceTypeEnum.Remote, LoggingLevelEnum.Normal)
            Try
                ' Only search text, users-only and include-deleted are copied straight from the
                ' client; the category needs a lookup first.
                Dim filterContactsParams As New FilterContactsParams With {
                        .SearchText = params.SearchText,
                        .OnlyShowUsers = params.OnlyShowUsers,
                        .IncludeDeleted = params.IncludeDeleted
                    }
                ' A reference of 0 or less means no category filter. For example, a reference of 5
                ' loads all categories and looks up 5 among them. If the category read returns
                ' Nothing, SelectedCategory stays unset and the list is not filtered by category.
                If params.SelectedCategoryReference > 0 Then
                    Dim cats As List(Of Category) = Await cn.DirectoryDatabase.ReadContactCategoriesAsync(True)
                    If cats IsNot Nothing Then
                        filterContactsParams.SelectedCategory = FindCategoryByReference(params.SelectedCategoryReference, cats)
                    End If
                End If
                ' The list from the database is returned as it is, with no further filtering or
                ' sorting here.
                Dim res As List(Of FilteredContact) = Await cn.DirectoryDatabase.ReadFilteredContactsAsync(filterContactsParams, True)

                Return New ObjectResult(Of List(Of FilteredContact))(res)
            Catch ex As Exception
                Return New ObjectResult(Of List(Of FilteredContact))(ex)
            End Try
        Catch ex As Exception
            ' Reached for failures outside the inner Try, such as the connection lookup or a gate
            ' check that throws; each is reported before being wrapped into the result.
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of List(Of FilteredContact))(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Server, "")
        End Try
    End Function

#End Region

End Class
