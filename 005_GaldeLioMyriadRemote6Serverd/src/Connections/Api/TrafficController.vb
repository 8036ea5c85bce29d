' Web API endpoints that write and read station advert logs. The write endpoint groups posted
' advert items into breaks by exact UTC time, then by local calendar day, and writes each day's
' breaks into that day's advert log file from the station settings. The read endpoint returns
' advert items from the play log database for a UTC time range. Both respond Service Unavailable
' when the internal database is not loaded, and both rely on the attribute authorization having
' passed.
Imports System.Net
Imports System.Security.Claims
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadMediaEngineCore6.Adverts
Imports GaldeLio.MyriadMediaEngineCore6.PlayHistory
Imports GaldeLio.MyriadRemote6.Core
Namespace Connections.Api

    Public Class TrafficController
        Inherits ApiController

        <HttpPost>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=True, AllowAccessViaUserToken:=True)>
        Public Function WriteAdvertLogs(ByVal stationId As Integer, <FromBody> logItems As List(Of AdvertLogItem)) As BooleanResult
            ' Checked first because the database also supplies the station's play log settings
            ' used for file names.
            If RemoteEditEngine.Current.InternalMyriadDatabase Is Nothing Then Throw New HttpResponseException(HttpStatusCode.ServiceUnavailable)

            'user permission check
            Dim currentUser As MyriadUser = Nothing
            ' The permission check runs only for a claims identity, and system accounts pass it
            ' without the mass edit permission.
            Dim identity = TryCast(Me.User.Identity, ClaimsIdentity)
            If identity IsNot Nothing Then
                Dim validatedInfo = AuthorizedOpenApiConnections.GetValidatedUserInfo(identity)
                currentUser = validatedInfo?.User?.GetAsMyriadUser
                If currentUser Is Nothing Then Return New BooleanResult With {.FailMessage = Localisation.My.Resources.GeneralResources.UserNotAuthenticatedText}
                If Not currentUser.IsSystemAccount AndAlso Not currentUser.MyriadPermissions.Log.CanMassEditLogRemotely Then Return New BooleanResult With {.FailMessage = MyriadRemote6.Core.My.Resources.RESStringResources.UserNoPermissionMassEditLogRemotelyErrorText}
            End If

            Dim myriad = RemoteEditEngine.Current.InternalMyriadDatabase

            For Each item In logItems
                ' Unspecified times are marked as UTC so the later conversions and formatting
                ' treat them as UTC.
                If item.DateTimeUtc.Kind = DateTimeKind.Unspecified Then item.DateTimeUtc = DateTime.SpecifyKind(item.DateTimeUtc, DateTimeKind.Utc)
            Next

            Dim orderedItems = logItems.OrderBy(Function(item) item.DateTimeUtc)
            ' Items with the same UTC time form one break, and sorting first keeps breaks and
            ' their adverts in time order.
            Dim grouped = orderedItems.GroupBy(Function(item) item.DateTimeUtc, Function(breakDateTimeUtc, a) New With {.breakDateTimeUtc = breakDateTimeUtc, .Group = a}).ToList
            ' Each day has its own log file, so breaks are bucketed by local date; with a UTC+2
            ' offset, a break at 22:30 UTC on the 1st lands in the 2nd's file.
            Dim localGrouped = grouped.GroupBy(Function(break) break.breakDateTimeUtc.ToLocalTime.Date, Function(localBreakDate, a) New With {.localBreakDate = localBreakDate, .Group = a}).ToList
            Dim playLog = myriad.GetSharedPlayoutLog(stationId, True)

            For Each break In localGrouped
                Dim sb As New Text.StringBuilder

                ' A day with no configured file name is skipped silently.
                Dim advertsFolderPath = playLog.StationSettings.AdvertLogs.GetLogFilenames(break.localBreakDate, False).FirstOrDefault
                If advertsFolderPath > "" Then
                    For Each subBreak In break.Group
                        For Each advert In subBreak.Group
                            ' Line timestamps follow the station's file naming choice, local time
                            ' unless UTC names are configured.
                            Dim ac = If(Not playLog.StationSettings.AdvertLogs.UseUTCForFilenames, subBreak.breakDateTimeUtc.ToLocalTime, subBreak.breakDateTimeUtc)
                            Dim ad = ScheduledLogFile.Adverts.CreateAutoFormatLogFileLine(ac, "", ToInvariantString(advert.MediaId), advert.AdvertTitle, advert.SchedulerReference, advert.Duration, advert.Notes, 0, "log")
                            sb.AppendLine(ad)
                        Next
                        ' A blank line separates breaks in the file.
                        sb.AppendLine()
                    Next

                    ' A failure to create the folder is ignored here and surfaces as a write error
                    ' below.
                    If Not IO.Directory.Exists(IO.Path.GetDirectoryName(advertsFolderPath)) Then
                        Try
                            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(advertsFolderPath))
                        Catch ex As Exception

                        End Try
                    End If
                    Try
                        Dim data = sb.ToString
                        ' Replaces the whole day file with only the posted items for that day;
                        ' days written before a failure stay written.
                        IO.File.WriteAllText(advertsFolderPath, data)
                    Catch ex As Exception
                        Dim result = ReportError("writing the advert breaks to storage", ex, True)
                        Return New BooleanResult(result, ex)
                    End Try
                End If
            Next

            Return BooleanResult.TrueResult
        End Function

        <HttpGet>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
        Public Async Function ReadAdvertPlayLogs(stationId As Integer, startDateTimeUtc As Date, endDateTimeUtc As Date) As Task(Of ObjectResult(Of List(Of AdvertLogItem)))
            If RemoteEditEngine.Current.InternalMyriadDatabase Is Nothing Then Throw New HttpResponseException(HttpStatusCode.ServiceUnavailable)
            Dim readResult = Await RemoteEditEngine.Current.InternalMyriadDatabase.PlayLog.ReadDisplayItemsAsync(New IPlayLog.ReadDisplayItemsParams With {.StationId = stationId, .StartDateTimeUtc = startDateTimeUtc, .EndDateTimeUtc = endDateTimeUtc, .UseItemType = True, .ItemType = MediaItemTypes.Advert, .LocationId = -1}, Nothing, True)
            Dim items = readResult
            ' A null read is returned as a fail message rather than an exception.
            If items Is Nothing Then Return New ObjectResult(Of List(Of AdvertLogItem)) With {.FailMessage = MyriadRemote6.Core.My.Resources.RESStringResources.FailedToReadItemsFromDatabaseText}

            Dim adverts = items.Select(Function(item) item.ToAdvertLogItem).ToList
            Return New ObjectResult(Of List(Of AdvertLogItem))(adverts)
        End Function

    End Class

End Namespace
