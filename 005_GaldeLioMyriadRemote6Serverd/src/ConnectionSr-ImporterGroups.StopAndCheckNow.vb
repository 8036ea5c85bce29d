' Relays two hub calls from a remote SignalR client to an AutoImporter instance over HTTP: one
' stops an importer group and the other makes it check now. Each method looks up the caller's
' RemoteConnection from the hub connection id and updates its message-received date. It then
' checks the station feature and the directory login before doing any network work. The instance's
' base address comes from ReadAutoImporterOpenAPIValues for the group reference, and the reply to
' a bodiless POST is returned as a BooleanResult. Failures become a failed BooleanResult instead
' of reaching the client.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR
Imports Prism.Events
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Web.Http
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports System.Web

#If Server = 1 Then
#ElseIf Client <> 1 Then
Namespace Global.GaldeLio.MyriadRemote6.Serverd
#End If


Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IImporterGroupsSr

#If Server = 1 OrElse Client <> 1 Then
    ''' <summary>
    ''' Compiled only when Server is 1 or Client is not 1, so a build with only Client set to 1 gets
    ''' neither method from here.
    ''' </summary>
    Public Async Function StopImporterGroup(groupReference As Integer) As Task(Of BooleanResult) Implements IImporterGroupsSr.StopImporterGroup
        EnterMethod2(DebugMode.RES, "", "StopImporterGroup", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-ImporterGroups.vb", 886)
        Try
            'Check permissions
            Dim oConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            ' If no connection matches the id, this call throws a NullReferenceException, which
            ' the outermost Catch reports as a connection that could not be found.
            oConnection.UpdateMessageReceivedDate()

            ' The station feature is checked before the login, so a station without it gets this
            ' message even when the user is not logged in.
            If Not oConnection.CanRemoteManageImporterGroups Then
                Append("Does not have CanRemoteManageImporterGroups feature", DebugMode.RES, DebugIndent.None)
                Return New BooleanResult(False, My.Resources.RESStringResources.StationNotEnabledForRemoteAutoImporterManagementText)
            End If

            ' A Nothing MyriadUser counts as not logged in through the ?. operator. A MyriadUser
            ' that is not a Contact makes DirectCast throw, and that exception lands in the
            ' outermost Catch.
            If oConnection.DirectoryDatabase Is Nothing OrElse DirectCast(oConnection.MyriadUser, GaldeLio.Directory6.Contact)?.DirectoryPermissions Is Nothing Then
                Append("Not logged in", DebugMode.RES, DebugIndent.None)
                Return New BooleanResult(False, My.Resources.GeneralResources.NotLoggedInText)
            End If

            Try
                Dim oResult As ObjectResult(Of ReadValues) = Await ReadAutoImporterOpenAPIValues(groupReference)

                ' A blank or missing base address, or a Nothing oResult, means the lookup gave
                ' nothing usable, so its result is converted and returned without contacting any
                ' instance.
                If String.IsNullOrWhiteSpace(oResult?.Result.baseUrl) Then
                    Return New BooleanResult(oResult)
                Else
                    Dim sQuery As String = $"?reference={ToInvariantString(groupReference)}"

                    ' baseUrl is joined without a separator, so it must end with a slash. For
                    ' group 12 this gives the base address followed by
                    ' AutoImporter/StopImporterGroup?reference=12.
                    Dim sUrl As String = oResult?.Result.baseUrl & "AutoImporter/StopImporterGroup" & sQuery
                    ' The POST carries no body, and the group reference travels only in the query
                    ' string.
                    Dim oRequest As New HttpRequestMessage(HttpMethod.Post, sUrl)

                    Try
                        'Send it
                        Dim oResponse As HttpResponseMessage = Await WebUtilitiesShared.SharedHttpClient.SendAsync(oRequest)

                        ' A non-success status throws HttpRequestException here, so the reply body
                        ' is parsed only for 2xx responses.
                        oResponse.EnsureSuccessStatusCode()

                        Dim result As BooleanResult = Await oResponse.Content.ReadAsAsync(Of BooleanResult)()

                        Return result
                    Catch ex As HttpRequestException
                        ' HTTP failures, including the status check above, are reported with False
                        ' as the last flag. Any other exception, such as a body that cannot be
                        ' read as a BooleanResult, uses True.
                        Dim sError As String = ReportError("reading the success/fail result from the AutoImporter instance", ex, True, False)
                        ' The hub caller never sees this HttpResponseException, because the
                        ' enclosing Catch below takes it and turns it into a failed BooleanResult.
                        Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.InternalServerError) With {.Content = New StringContent(sError)})
                    Catch ex As Exception
                        Dim sError As String = ReportError("reading the success/fail result from the AutoImporter instance", ex, True, True)
                        Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.InternalServerError) With {.Content = New StringContent(sError)})
                    End Try

                End If

            Catch ex As Exception
                ' Every failure from the address lookup onward ends here, including the rethrown
                ' error text, which is written into the connection's own log before the failed
                ' result is returned.
                oConnection.AddToLog(String.Format(My.Resources.PlayoutStringResources.FailedToSendCommandToAutoImporterValueText, ex.ToString()), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
                Return New BooleanResult("", ex)
            End Try

        Catch ex As Exception
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult("", ex)
        Finally
            ' Runs on every return and exception path, so each EnterMethod2 trace is paired with
            ' an exit.
            ExitMethod2(DebugMode.RES, "", "StopImporterGroup", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-ImporterGroups.vb", 952)
        End Try

    End Function

    ''' <summary>
    ''' Follows the same steps as StopImporterGroup and differs only in the AutoImporter/CheckNow
    ''' endpoint, so changes to the checks or error handling belong in both.
    ''' </summary>
    Public Async Function CheckImporterGroupNow(groupReference As Integer) As Task(Of BooleanResult) Implements IImporterGroupsSr.CheckImporterGroupNow
        EnterMethod2(DebugMode.RES, "", "CheckImporterGroupNow", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-ImporterGroups.vb", 958)
        Try
            'Check permissions
            Dim oConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            oConnection.UpdateMessageReceivedDate()

            If Not oConnection.CanRemoteManageImporterGroups Then
                Append("Does not have CanRemoteManageImporterGroups feature", DebugMode.RES, DebugIndent.None)
                Return New BooleanResult(False, My.Resources.RESStringResources.StationNotEnabledForRemoteAutoImporterManagementText)
            End If

            If oConnection.DirectoryDatabase Is Nothing OrElse DirectCast(oConnection.MyriadUser, GaldeLio.Directory6.Contact)?.DirectoryPermissions Is Nothing Then
                Append("Not logged in", DebugMode.RES, DebugIndent.None)
                Return New BooleanResult(False, My.Resources.GeneralResources.NotLoggedInText)
            End If

            Try
                Dim oResult As ObjectResult(Of ReadValues) = Await ReadAutoImporterOpenAPIValues(groupReference)

                If String.IsNullOrWhiteSpace(oResult?.Result.baseUrl) Then
                    Return New BooleanResult(oResult)
                Else
                    Dim sQuery As String = $"?reference={ToInvariantString(groupReference)}"

                    ' For group 12 this gives the base address followed by
                    ' AutoImporter/CheckNow?reference=12.
                    Dim sUrl As String = oResult?.Result.baseUrl & "AutoImporter/CheckNow" & sQuery
                    Dim oRequest As New HttpRequestMessage(HttpMethod.Post, sUrl)

                    Try
                        'Send it
                        Dim oResponse As HttpResponseMessage = Await WebUtilitiesShared.SharedHttpClient.SendAsync(oRequest)

                        oResponse.EnsureSuccessStatusCode()

                        Dim result As BooleanResult = Await oResponse.Content.ReadAsAsync(Of BooleanResult)()

                        Return result
                    Catch ex As HttpRequestException
                        Dim sError As String = ReportError("reading the success/fail result from the AutoImporter instance", ex, True, False)
                        Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.InternalServerError) With {.Content = New StringContent(sError)})
                    Catch ex As Exception
                        Dim sError As String = ReportError("reading the success/fail result from the AutoImporter instance", ex, True, True)
                        Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.InternalServerError) With {.Content = New StringContent(sError)})
                    End Try

                End If

            Catch ex As Exception
                oConnection.AddToLog(String.Format(My.Resources.PlayoutStringResources.FailedToSendCommandToAutoImporterValueText, ex.ToString()), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
                Return New BooleanResult("", ex)
            End Try

        Catch ex As Exception
            ' Reached when the connection lookup or a permission check throws, and the exception
            ' itself is carried in the returned result.
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult("", ex)
        Finally
            ExitMethod2(DebugMode.RES, "", "CheckImporterGroupNow", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-ImporterGroups.vb", 1024)
        End Try

    End Function
#End If

End Class


#If Server = 1 Then
#ElseIf Client <> 1 Then
End Namespace
#End If
