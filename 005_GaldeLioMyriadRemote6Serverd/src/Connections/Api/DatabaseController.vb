' Exposes HTTP GET endpoints over the internal station database held by RemoteEditEngine.Current:
' clearing the station enabler code cache, starting housekeeping, listing locations and building a
' database file statistics report. Each action first answers 503 Service Unavailable when that
' database is Nothing. The two write actions then resolve a claims identity to a user and return a
' fail message unless the user is a system account or may edit database settings. The read actions
' make no such user check and rely only on their attributes.
Imports System.Web.Http
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports System.Net
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.Common6

Namespace Connections.Api

    Public Class DatabaseController
        Inherits ApiController

        ''' <summary>
        ''' Needs write permission on an API key, while a user token is also accepted.
        ''' </summary>
        <HttpGet>
        <Authorize>
        <AuthorizeByApiKeyAttribute(NeedsWritePermission:=True, AllowAccessViaUserToken:=True)>
        Public Function FlushStationEnablerCodeCache() As BooleanResult

            If RemoteEditEngine.Current.InternalMyriadDatabase Is Nothing Then
                Throw New HttpResponseException(HttpStatusCode.ServiceUnavailable)
            End If

            Dim identity = TryCast(User.Identity, System.Security.Claims.ClaimsIdentity)
            ' When the identity is not a ClaimsIdentity, the whole user check is skipped and the
            ' cache is still flushed.
            If identity IsNot Nothing Then

                Dim UserValidatedByToken = GetValidatedUserInfo(identity)
                Dim FromUser = UserValidatedByToken?.User?.GetAsMyriadUser

                If FromUser Is Nothing Then
                    Return New BooleanResult With {.FailMessage = Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.GeneralResources.UserNotAuthenticatedText}
                End If

                ' System accounts pass without needing the CanEditDatabaseSettings permission.
                If Not FromUser.IsSystemAccount Then
                    If Not FromUser.MyriadPermissions.General.CanEditDatabaseSettings Then
                        Return New BooleanResult With {.FailMessage = Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.RESStringResources.UserCannotChangeDatabaseSettingsText}
                    End If
                End If

            End If

            ' The internal database is cleared first, then every connection's database; the
            ' null-conditionals skip connections that have no database.
            RemoteEditEngine.Current.InternalMyriadDatabase.ClearStationEnablerCodeCache()
            RemoteEditEngine.Current.ExecuteActionOnAllConnections(Sub(conn) conn?.MyriadDatabase?.ClearStationEnablerCodeCache())
            Return BooleanResult.TrueResult
        End Function


        <HttpGet>
        <Authorize>
        <AuthorizeByApiKeyAttribute(NeedsWritePermission:=True, AllowAccessViaUserToken:=True)>
        Public Function RunHousekeeping() As BooleanResult

            Dim LDB = RemoteEditEngine.Current.InternalMyriadDatabase
            If LDB Is Nothing Then
                Throw New HttpResponseException(HttpStatusCode.ServiceUnavailable)
            End If

            Dim identity = TryCast(User.Identity, System.Security.Claims.ClaimsIdentity)
            ' As in FlushStationEnablerCodeCache, a non-claims identity skips the user and
            ' permission check.
            If identity IsNot Nothing Then

                Dim UserValidatedByToken = GetValidatedUserInfo(identity)
                Dim FromUser = UserValidatedByToken?.User?.GetAsMyriadUser

                If FromUser Is Nothing Then
                    Return New BooleanResult With {.FailMessage = Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.GeneralResources.UserNotAuthenticatedText}
                End If

                If Not FromUser.IsSystemAccount Then
                    If Not FromUser.MyriadPermissions.General.CanEditDatabaseSettings Then
                        Return New BooleanResult With {.FailMessage = Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.RESStringResources.UserCannotChangeDatabaseSettingsText}
                    End If
                End If

            End If

            ' The directory database is taken from the application, not from RemoteEditEngine, and
            ' is not checked for Nothing here.
            Dim DDB = My.Application.DirectoryDatabase

            ' Directory housekeeping is started and never awaited, so its outcome and any
            ' exception do not reach the response.
            Task.Run(Async Function() Await DDB.RunHouseKeepingAsync())
            ' The true argument and the Nothing second argument are passed to
            ' CheckAndRunHousekeepingAsync, which runs in the background while the action returns.
            Dim ResultTask = Task.Run(Async Function() Await LDB.CheckAndRunHousekeepingAsync(True, Nothing))
            ' The result only says that a task object was created, not that housekeeping finished
            ' or succeeded.
            Return New BooleanResult(ResultTask IsNot Nothing)
        End Function

        <HttpGet>
        <Authorize>
        <AuthorizeByApiKeyAttribute(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
        Public Async Function ReadLocations(Optional softwareType As MyriadDatabaseCore6.LocationInfo.SoftwareTypeEnum? = Nothing) As Task(Of List(Of LocationInfo))

            If RemoteEditEngine.Current.InternalMyriadDatabase Is Nothing Then
                Throw New HttpResponseException(HttpStatusCode.ServiceUnavailable)
            End If

            ' A Nothing softwareType is passed straight through to the read along with the other
            ' arguments.
            Dim Locations = Await RemoteEditEngine.Current.InternalMyriadDatabase.ReadLocationInfosAsync(softwareType, Nothing, True)
            If Locations IsNot Nothing Then
                For Each Loc As LocationInfo In Locations
                    ' API keys are cleared on each returned location so they are not sent in the
                    ' response.
                    Loc.APIKeys = Nothing
                Next
            End If
            Return Locations

        End Function

        <HttpGet>
        <Authorize>
        <AuthorizeByApiKeyAttribute(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
        Public Async Function ReadDatabaseFileStatsReport() As Task(Of List(Of MyriadDatabaseCore6.Reports.ReportItem))

            Dim MDB = RemoteEditEngine.Current.InternalMyriadDatabase
            If MDB Is Nothing Then
                Throw New HttpResponseException(HttpStatusCode.ServiceUnavailable)
            End If

            ' The report is built against the internal database with SilentMode set.
            Dim RPT As New MyriadDatabaseCore6.Reports.Database.DatabaseFileStatsReport With {
                .SilentMode = True,
                .StationDatabase = MDB
            }
            Dim reportItems As New List(Of MyriadDatabaseCore6.Reports.ReportItem)
            ' The report fills the list passed in, and that list is what the action returns,
            ' possibly empty.
            Await RPT.CreateReportWorkAsync(reportItems, Nothing, Nothing)
            Return reportItems
        End Function

    End Class

End Namespace
