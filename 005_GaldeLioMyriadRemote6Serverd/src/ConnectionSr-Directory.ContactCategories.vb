' Hub methods that let a remote client read and write the contact categories of the directory
' database belonging to its connection. Each category method finds the RemoteConnection by the
' SignalR connection id, marks it as having received a message, checks features and permissions,
' and then calls rc.DirectoryDatabase. The outcome, or any exception, comes back wrapped in a
' result object instead of being thrown. EnterMethod2 and ExitMethod2 bracket each category
' method, with the exit in a Finally so it runs on every return path. Reading needs directory
' management and CanEditUsersAnywhere, while writing needs remote admin and
' CanEditDatabaseSettings.
Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core

Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)

#Region "Categories"

    Public Async Function ReadContactCategories() As Task(Of ObjectResult(Of List(Of Category))) Implements IDirectorySr.ReadContactCategories

        EnterMethod2()

        Try

            Dim rc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            rc.UpdateMessageReceivedDate()

            ' A negative StationId means no station is selected. It is checked before the feature
            ' and permission gates, so that message wins when several checks would fail.
            If rc.StationId < 0 Then
                Append(DatabaseResources.NoStationSelectedText)
                Return New ObjectResult(Of List(Of Category))(Nothing, DatabaseResources.NoStationSelectedText)
            End If

            If Not rc.CanRemoteManageDirectory Then
                Append("Does not have Manage Directory feature")
                Return New ObjectResult(Of List(Of Category))(Nothing, RESStringResources.StationNotEnabledForRemoteDirectoryManagementText)
            End If

            ' The null-conditional also covers a missing MyriadUser, so the dereference on the
            ' next check is reached only when both the user and its directory permissions exist.
            If rc.DirectoryDatabase Is Nothing OrElse rc.MyriadUser?.DirectoryPermissions Is Nothing Then
                Append("Not logged in")
                Return New ObjectResult(Of List(Of Category))(Nothing, GeneralResources.NotLoggedInText)
            End If

            If Not rc.MyriadUser.DirectoryPermissions.CanEditUsersAnywhere Then
                Append("Doesn't have CanEditUsersAnywhere permissions")
                Return New ObjectResult(Of List(Of Category))(Nothing, PlayoutStringResources.DontHaveCorrectPermissionsToEditUsersRemotelyText)
            End If

            ' This inner Try turns a database failure into a failed result without calling
            ' ReportError. The outer Catch reports failures from the connection lookup and the
            ' checks.
            Try

                Dim result As List(Of Category) = Await rc.DirectoryDatabase.ReadContactCategoriesAsync(True)

                Return New ObjectResult(Of List(Of Category))(result)

            Catch ex As Exception
                Return New ObjectResult(Of List(Of Category))(ex)
            End Try

        Catch ex As Exception
            ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of List(Of Category))(ex)
        Finally
            ExitMethod2()
        End Try

    End Function

    ''' <summary>
    ''' Unlike the read of the categories, this method has no feature or permission checks. A
    ''' missing DirectoryDatabase shows up as an exception that the Catch below turns into a failed
    ''' result.
    ''' </summary>
    Public Async Function ReadContactCategoriesLastModifiedDate() As Task(Of DateTimeResult) Implements IDirectorySr.ReadContactCategoriesLastModifiedDate

        EnterMethod2()

        ' The read below is synchronous, and this await gives the Async function something to
        ' await so it can still return a Task.
        Await Task.CompletedTask

        Dim result As Date

        Try

            Dim rc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            rc.UpdateMessageReceivedDate()

            result = rc.DirectoryDatabase.ReadContactCategoriesLastModifiedDate()

            Append2(___BRDebug.DebugMode, String.Format("Result: {0}", result.ToString))

            Return New DateTimeResult(result)

        Catch ex As Exception
            ' The text returned by ReportError becomes the FailMessage, so the client sees the
            ' same message that was reported.
            Dim message As String = ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New DateTimeResult(ex) With {
                .FailMessage = message
            }
        Finally
            ExitMethod2()
        End Try

    End Function

    Public Async Function WriteContactCategories(categories As List(Of Category), params As IDirectorySr.WritePropertiesParams) As Task(Of BooleanResult) Implements IDirectorySr.WriteContactCategories

        EnterMethod2()

        Try

            ' A null list is rejected before the connection is looked up, so the received date is
            ' not updated for such a call.
            If categories Is Nothing Then
                Return New BooleanResult() With {
                    .FailMessage = PlayoutStringResources.NoCategoriesWereSuppliedText
                }
            End If

            Dim rc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            rc.UpdateMessageReceivedDate()


            If Not rc.CanRemoteAdminister Then
                rc.AddToLog(PlayoutStringResources.RejectedWriteDirectoryCategoriesRemoteAdminNotEnabledText)
                Return New BooleanResult(False, RemoteResources.RemoteAdminFeaturesNotEnabledErrorText)
            End If

            ' Each level is tested in turn so that reading CanEditDatabaseSettings below cannot
            ' hit a null reference.
            If rc.MyriadUser Is Nothing OrElse rc.MyriadUser.MyriadPermissions Is Nothing OrElse rc.MyriadUser.MyriadPermissions.General Is Nothing Then
                Return New BooleanResult() With {
                    .FailMessage = GeneralResources.NotLoggedInText
                }
            End If

            If Not rc.MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
                Append("Doesn't have CanEditDatabaseSettings permissions")
                Return New BooleanResult(False, PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText)
            End If


            Dim Result As BooleanResult = Await rc.DirectoryDatabase.WriteContactCategoriesAsync(categories)


            ' The last-modified date is stored only after a successful write, and only when the
            ' caller supplied one. If params is Nothing, the null-conditional yields Nothing and
            ' the If treats it as False.
            If CommonMethods.IsSuccess(Result) Then
                rc.AddToLog(PlayoutStringResources.WrittenDatabaseCategoriesText)

                If params?.LastModifiedDateUtc.HasValue Then
                    rc.DirectoryDatabase.WriteContactCategoriesLastModifiedDate(params.LastModifiedDateUtc.Value)
                End If
            End If

            ' Result is accessed with ?. because the database call may return Nothing, and the
            ' method returns Result as it stands.
            Append2(___BRDebug.DebugMode, String.Format("Result {0}", Result?.ToString))

            Return Result


        Catch ex As Exception
            ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New BooleanResult(ex)
        Finally
            ExitMethod2()
        End Try

    End Function

    ''' <inheritdoc/>
    <Obsolete("Use `ReadSecurityGroups` instead.")>
    Public Async Function ReadContactSecurityGroups() As Task(Of ObjectResult(Of List(Of SecurityGroup))) Implements IDirectorySr.ReadContactSecurityGroups
        ' Forwards to ReadSecurityGroups and returns its result unchanged.
        Dim result = Await ReadSecurityGroups()

        Return result
    End Function

#End Region

End Class
