' Lets a SignalR client ask for the status of an auto importer application. GetAutoImporterStatus
' checks the caller's connection for the importer-group permission and a login, then calls
' ReadAutoImporterOpenAPIValues to pick an auto importer location and build its OpenAPI base URL.
' It then sends an HTTP GET to that application's "Application/GetStatus" endpoint and
' deserializes the reply. Every failure ends as an ObjectResult carrying a message or exception
' rather than an exception thrown to the hub caller.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.ImporterGroups
Imports GaldeLio.MyriadDatabaseCore6.LocationInfo
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR

Imports GaldeLio.MyriadCore6.Connections

Imports System.Web.Http
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports System.Net.Http

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IConnectionSr, IImporterGroupsSr

    ''' <summary>
    ''' Resolves which auto importer to query and returns its OpenAPI base URL in ReadValues; lookup
    ''' failures come back as FailMessage results, and unexpected exceptions come back as an error
    ''' result rather than being thrown.
    ''' </summary>
    Private Shared Async Function ReadAutoImporterOpenAPIValues(groupReference As Integer) As Task(Of ObjectResult(Of ReadValues))

        ' Checked before the Try so a missing database gives a plain message result instead of an
        ' exception report.
        If RemoteEditEngine.Current.InternalMyriadDatabase Is Nothing Then
            Return New ObjectResult(Of ReadValues) With {.FailMessage = My.Resources.PlayoutStringResources.DatabaseConnectionCouldNotBeFoundText}
        End If

        Try

            Dim myDb As MyriadDatabase = RemoteEditEngine.Current.InternalMyriadDatabase

            Dim importerGroupId As Integer

            ' A groupReference of zero or less skips the group lookup, leaving importerGroupId at
            ' 0 so the most recently used application is chosen below.
            If groupReference > 0 Then
                Dim importerGroup As ImporterGroup = Await myDb.ImporterGroupStorage.ReadImporterGroupAsync(groupReference, (False), (True))
                importerGroupId = importerGroup?.LocationID
            End If

            Dim aiLocation As GaldeLio.MyriadDatabaseCore6.LocationInfo

            If importerGroupId = 0 Then
                'Pick first auto importer application
                Dim allAiLocations As List(Of GaldeLio.MyriadDatabaseCore6.LocationInfo) = Await myDb.ReadLocationInfosAsync(SoftwareTypeEnum.AutoImporterApplication, Nothing, (True))
                If allAiLocations Is Nothing OrElse allAiLocations.Count = 0 Then
                    Return New ObjectResult(Of ReadValues) With {.FailMessage = My.Resources.PlayoutStringResources.CouldNotFindAnyAutoImporterApplicationsInTheMyriadDatabaseText}
                End If
                ' Chooses the application with the latest LastUsedUtc; for entries last used an
                ' hour ago and a day ago, the one used an hour ago wins.
                aiLocation = allAiLocations.OrderByDescending(Function(aiApp) aiApp.LastUsedUtc).FirstOrDefault
                If aiLocation IsNot Nothing Then
                    importerGroupId = aiLocation.LocationId
                End If
            Else
                ' Here importerGroupId holds the group's LocationID, so this reads the location
                ' the group is assigned to.
                aiLocation = Await myDb.ReadLocationInfoAsync(importerGroupId, (True))
            End If

            If aiLocation Is Nothing Then
                Return New ObjectResult(Of ReadValues) With {.FailMessage = My.Resources.PlayoutStringResources.CouldNotFindLocationInfoForAnyAutoImporterApplicationsText}
            End If

            Dim baseUrl As String = Nothing

            ' Only auto importer applications get a URL; any other software type leaves baseUrl as
            ' Nothing, which makes the caller return without sending a request.
            Select Case aiLocation.SoftwareType
                Case SoftwareTypeEnum.AutoImporterApplication
                    baseUrl = SharedFn.GetAutoImporterOpenApiEndpoint(aiLocation.GetSuggestedNetworkConnectionAddress, Nothing, (False))
            End Select

            Return New ObjectResult(Of ReadValues)(New ReadValues With {.baseUrl = baseUrl})

        Catch ex As Exception

            ' The error is reported and wrapped in the result, so callers must check the result
            ' instead of relying on a Catch.
            Dim errorMessage = ___BRDebug.ReportError("finding the location of the AutoImporter instance for this station", ex)
            Return New ObjectResult(Of ReadValues)(errorMessage, ex)

        End Try

    End Function

    Public Async Function GetAutoImporterStatus(groupReference As Integer) As Task(Of ObjectResult(Of ImporterGroups.AutoImporterApplicationStatus)) Implements IImporterGroupsSr.GetAutoImporterStatus

        ___BRDebug.EnterMethod2()

        Try

            ' Exceptions from looking up or updating the connection are handled by the outermost
            ' Catch, which reports them with the could-not-find-connection text.
            Dim g As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            g.UpdateMessageReceivedDate()

            ' The permission check comes before the login check, so an unpermitted station gets
            ' the feature message even when nobody is logged in.
            If Not g.CanRemoteManageImporterGroups Then
                ___BRDebug.Append("Does not have CanRemoteManageImporterGroups feature")
                Return New ObjectResult(Of ImporterGroups.AutoImporterApplicationStatus)(Nothing, My.Resources.RESStringResources.StationNotEnabledForRemoteAutoImporterManagementText)
            End If

            If g.DirectoryDatabase Is Nothing OrElse g.MyriadUser?.DirectoryPermissions Is Nothing Then
                ___BRDebug.Append("Not logged in")
                Return New ObjectResult(Of ImporterGroups.AutoImporterApplicationStatus)(Nothing, My.Resources.GeneralResources.NotLoggedInText)
            End If

            Try

                Dim openApiValues As ObjectResult(Of ReadValues) = Await ReadAutoImporterOpenAPIValues(groupReference)
                ' Hands openApiValues on unchanged, so its FailMessage reaches the client.
                If String.IsNullOrWhiteSpace(openApiValues?.Result.baseUrl) Then
                    Return New ObjectResult(Of ImporterGroups.AutoImporterApplicationStatus)(openApiValues)
                End If

                Dim ParameterString As String = ""

                ' String.Concat inserts no separator, so baseUrl must already end with one; with
                ' ParameterString empty, a base of ".../api/" gives
                ' ".../api/Application/GetStatus".
                Dim uri As String = String.Concat(openApiValues?.Result.baseUrl, "Application/GetStatus", ParameterString)

                Dim request = New HttpRequestMessage(HttpMethod.Get, uri)

                Try

                    Dim response As System.Net.Http.HttpResponseMessage = Await WebUtilitiesShared.SharedHttpClient.SendAsync(request)

                    ' Any non-success status code throws HttpRequestException here, which the
                    ' first Catch below handles.
                    response.EnsureSuccessStatusCode()

                    ' ReadAsAsync deserializes the body with the content formatters of
                    ' System.Net.Http.Formatting, according to the response's content type.
                    Dim applicationStatus As ImporterGroups.AutoImporterApplicationStatus = Await response.Content.ReadAsAsync(Of ImporterGroups.AutoImporterApplicationStatus)()

                    Return New ObjectResult(Of ImporterGroups.AutoImporterApplicationStatus)(applicationStatus)
                Catch ex As Net.Http.HttpRequestException
                    Dim errorMessage1 = ___BRDebug.ReportError("reading the processed string from the AutoImporter instance", ex, (True))
                    ' This HttpResponseException is itself caught by the enclosing Catch, which
                    ' logs it to the connection and returns it inside an ObjectResult, so it does
                    ' not propagate further.
                    Throw New HttpResponseException(New HttpResponseMessage(Net.HttpStatusCode.InternalServerError) With {.Content = New StringContent(errorMessage1)})
                Catch ex As Exception
                    Dim errorMessage2 = ___BRDebug.ReportError("reading the processed string from the AutoImporter instance", ex, (True), (True))
                    Throw New HttpResponseException(New HttpResponseMessage(Net.HttpStatusCode.InternalServerError) With {.Content = New StringContent(errorMessage2)})
                End Try

            Catch ex As Exception
                ' Writes the full exception text into this connection's log before the error
                ' result is returned to the client.
                g.AddToLog(String.Format(My.Resources.PlayoutStringResources.FailedToReadAutoImporterStatusValueText, ex.ToString))
                Return New ObjectResult(Of ImporterGroups.AutoImporterApplicationStatus)("", ex)
            End Try

        Catch ex As Exception

            ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of ImporterGroups.AutoImporterApplicationStatus)("", ex)
        Finally
            ' Runs on every return and exception path, so it always pairs with the EnterMethod2
            ' call at the start.
            ___BRDebug.ExitMethod2()
        End Try

    End Function

End Class
