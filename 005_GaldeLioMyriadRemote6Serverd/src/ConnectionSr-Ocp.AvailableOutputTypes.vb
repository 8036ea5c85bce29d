' Returns the OCP output types a station can configure, as summary objects for the remote client
' connected to this SignalR hub. The caller's connection is looked up first and must pass the
' station, OCP permission and login checks. The station's stored output infos and its OCP feature
' flag then go to the shared OCP helper, which builds the full type list. Types without an icon
' get one from the WPF application resources, and hosted subscriptions have some types filtered
' out and relabelled. Errors come back inside the ObjectResult and are not thrown.
Imports System.IO
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadDatabaseCore6.OCP.Outputs
Imports GaldeLio.MyriadDatabaseCore6.OCP


Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IConnectionSr

#Region "API"

    Public Async Function GetAvailableOCPOutputTypes(stationId As Integer) As Task(Of ObjectResult(Of List(Of OutputTypeSummaryInfo))) Implements IConnectionSr.GetAvailableOCPOutputTypes
        Try
            ' Any exception before the inner Try, including a failed connection lookup or a null
            ' connection, reaches the outer Catch and is reported as a connection that could not
            ' be found.
            Dim conn = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            conn.UpdateMessageReceivedDate()

            ' A negative id means "use the connection's current station". For example, -1 with
            ' conn.StationId 4 becomes 4. If both are negative, the call ends with the no-station
            ' message.
            If stationId < 0 Then stationId = conn.StationId

            If stationId < 0 Then Return New ObjectResult(Of List(Of OutputTypeSummaryInfo))(Nothing, DatabaseResources.NoStationSelectedText)
            If conn.CanRemoteManageOcp = False Then Return New ObjectResult(Of List(Of OutputTypeSummaryInfo))(Nothing, RESStringResources.StationNotEnabledForRemoteOCPManagementText)

            ' The ?. operator makes a null user and a user without directory permissions both
            ' count as not logged in.
            If conn.DirectoryDatabase Is Nothing OrElse CType(conn.MyriadUser, Directory6.Contact)?.DirectoryPermissions Is Nothing Then
                Return New ObjectResult(Of List(Of OutputTypeSummaryInfo))(Nothing, GeneralResources.NotLoggedInText)
            End If

            Try
                ' The feature flag controls whether GetOutputTypesAsync includes outputs installed
                ' on the server.
                Dim useServerInstalledOutputs = Await conn.MyriadDatabase.IsStationFeatureEnabledAsync(stationId, EnablerCodeFeaturesFlags.Ocp)

                Dim res = Await conn.MyriadDatabase.OcpStorage.ReadOutputInfosAsync(stationId)

                Dim infos As List(Of OutputTypeSummaryInfo) = Nothing

                ' If the read result or its Result is null, infos stays Nothing and is passed to
                ' the helper as it is.
                If res?.Result IsNot Nothing Then
                    infos = res.Result.Select(Function(o) New OutputTypeSummaryInfo With {.OutputType = o.OutputType, .OutputTypeReference = o.OutputTypeReference}).ToList()
                End If

                Dim types = Await OcpShared.GetOutputTypesAsync(useServerInstalledOutputs, infos)

                For Each t In types
                    ' Only missing icons are filled in. A failed resource lookup is swallowed and
                    ' leaves the icon Nothing. FlacFile and Unset never get an icon here.
                    If t.Icon Is Nothing Then
                        Try
                            Select Case t.Type
                                Case OutputTypeEnum.Http
                                    t.Icon = My.MyWpfExtension.Application.FindResource("HttpIcon")

                                Case OutputTypeEnum.IpSerial
                                    t.Icon = My.MyWpfExtension.Application.FindResource("IpSerialIcon")

                                Case OutputTypeEnum.Dab
                                    t.Icon = My.MyWpfExtension.Application.FindResource("DABIcon")

                                Case OutputTypeEnum.ArqivaDAB
                                    t.Icon = My.MyWpfExtension.Application.FindResource("ArqivaDABIcon")

                                Case OutputTypeEnum.DabIfy
                                    t.Icon = My.MyWpfExtension.Application.FindResource("DABifyIcon")

                                Case OutputTypeEnum.BroadcastDotRadio
                                    t.Icon = My.MyWpfExtension.Application.FindResource("BroadcastDotRadioIcon")

                                Case OutputTypeEnum.FileFtp
                                    t.Icon = My.MyWpfExtension.Application.FindResource("FileFtpIcon")

                                Case OutputTypeEnum.FlacFile

                                Case OutputTypeEnum.Unset

                            End Select
                        Catch ex As Exception
                        End Try
                    End If
                Next

                Dim summaries As New List(Of OutputTypeSummaryInfo)

                'if hosted
                If conn.MyriadCloudSubscription > 0 Then
                    ' The loop runs over a ToList copy because types.Remove changes the list, and
                    ' enumerating the list while removing from it would throw.
                    For Each t In types.ToList
                        Try

                            If Not String.IsNullOrWhiteSpace(t.IniFilename) Then

                                ' Matching uses the upper-cased file name without its extension.
                                ' For example, "SamCast.ini" gives "SAMCAST", so that type is
                                ' removed.
                                Select Case IO.Path.GetFileNameWithoutExtension(t.IniFilename).ToUpper

                                    Case "BRENCODER", "BRMYRIADLOGGING5", "BRSMARTSIGN"
                                        types.Remove(t)
                                    Case "DEVASMARTGEN", "AUDEMATRDS", "AUDIOTXWEBSTREAM", "AUDESSENCEPRO2"
                                        types.Remove(t)
                                    Case "SAMCAST"
                                        types.Remove(t)
                                End Select

                            End If

                            ' The rename still runs for a type that was just removed, but it has
                            ' no effect because that type is no longer in the list. A null Text
                            ' throws, and the Catch below swallows it.
                            If t.Type = OutputTypeEnum.IpSerial Then
                                If t.Text.ToUpper = "IP/SERIAL" Then
                                    t.Text = "IP"
                                End If
                            End If

                        Catch ex As Exception
                        End Try
                    Next
                End If

                ' Summaries are built from the list after any hosted filtering, so removed types
                ' never reach the client.
                For Each t In types
                    Dim s = New OutputTypeSummaryInfo(t)
                    summaries.Add(s)
                Next

                Return New ObjectResult(Of List(Of OutputTypeSummaryInfo))(summaries)
            Catch ex As Exception
                ' The full exception text is logged under the OCP source before the exception is
                ' returned to the caller.
                conn.AddToLog(String.Format(PlayoutStringResources.FailedToReadOCPAvailableOutputTypesValueText, ex.ToString), AppLogItemStruct.SourceTypeEnum.Ocp, RemoteLogging.LoggingLevelEnum.Normal)
                Return New ObjectResult(Of List(Of OutputTypeSummaryInfo))(ex)
            End Try

        Catch ex As Exception
            ReportError(RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of List(Of OutputTypeSummaryInfo))(ex)
        End Try

    End Function

#End Region

End Class
