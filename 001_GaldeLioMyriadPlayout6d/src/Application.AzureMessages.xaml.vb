' Dispatches messages from the Azure messaging provider's topic event to the parts of the playout
' application they affect. Messages this process sent itself are dropped. Media action messages
' are only flagged as received. Log item changes are passed to the matching active station's log,
' found by a station id parsed from the topic. Settings-changed messages reload the named group of
' settings. Most failures are reported through ___BRDebug and echoed to the console, so they do
' not escape the Async Sub handler.
Imports GaldeLio.MyriadCore6


Imports GaldeLio.HardCoreClient6
Imports Prism.Commands
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Messaging
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadCore6.PlayoutItems
Imports GaldeLio.MyriadCore6.PlayoutItems.Interfaces.Essence
Imports GaldeLio.MyriadCore6.PlayoutItems.Interfaces.Essence.MediaFiles
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.Multimedia6

Partial Public Class Application
    Inherits System.Windows.Application

    ''' <summary>
    ''' As an Async Sub handler it returns to the event raiser at its first Await, so the raiser
    ''' does not wait for any reload below to finish.
    ''' </summary>
    Private Async Sub _AzureMessagingProvider_NewMessage(sender As IMessagingProvider, e As NewTopicMessageEventArgs) Handles AzureMessagingProvider.NewTopicMessage

        Dim sm As SettingsChangedMessage

        ' The self check comes before any type test, so an echo of this process's own message
        ' never reaches a branch.
        If e.IsFromSelf Then
            'Ignore
        ElseIf TypeOf e?.Message Is MediaActionMessage Then
            ' Only the received flag is set here, on the payload's event args viewed as
            ' MessageableEventArgsBase; no further dispatch happens in this handler.
            DirectCast(DirectCast(e.Message, MediaActionMessage).e, MessageableEventArgsBase).IsReceivedMessage =
                True
        ElseIf TypeOf e?.Message Is LogItemChangedMessage Then
            'Should be sent when a log item's content has changed
            With DirectCast(e.Message, LogItemChangedMessage)
                ' The flag is set before the args are handed to the log, so handlers can tell a
                ' remote change from a local one.
                .e.IsReceivedMessage = True 'make sure this doesn't get missed


                Try
                    ' The topic reference carries the station id, so a reference of "12" becomes
                    ' StationId 12; a non-numeric reference makes CInt throw, which the Catch
                    ' below reports.
                    Dim TopicStructure As TopicStructure = e.Topic
                    Dim StationId As Integer = CInt(TopicStructure.TopicReference)

                    ' Only stations active in this process get the item-changed event; the shared
                    ' log fetch below runs for every station id.
                    If ActiveStations.ContainsKey(StationId) Then
                        Dim ActiveStation = ActiveStations(StationId)
                        ' TryCast yields Nothing if the station's log is not a MyriadLog, and then
                        ' no event is fired.
                        Dim log As MyriadLog = TryCast(ActiveStation.MyriadLog, MyriadLog)
                        If log IsNot Nothing Then
                            ' After this, GetSharedPlayoutLog is still called with True for the
                            ' station, whether or not it was active.
                            log.TriggerItemChangedEvent(.e)
                        End If
                    End If

                    'get the log
                    ' IF the log is in memory then the events will be triggered already so only update if nessaccary
                    My.Application.MyriadDatabase _
                        .GetSharedPlayoutLog(StationId, True)

                Catch ex As Exception
                    ' The message's own text is printed in yellow after the report, so the failing
                    ' notification can be identified.
                    ___BRDebug.ReportError("distributing Log change notifications", ex, True)
                    Console.ForegroundColor = ConsoleColor.Yellow
                    Console.WriteLine(.ToString)
                    Console.ResetColor()
                End Try
            End With
        ElseIf TypeOf e?.Message Is SettingsChangedMessage Then
            'Server is notifying that there are changes that need to be loaded
            sm = DirectCast(e.Message, SettingsChangedMessage)


            ' A settings type with no Case below is silently ignored.
            Select Case sm.SettingsType


                ' All station attributes are cached in one awaited call instead of one reload per
                ' station.
                Case SettingsChangedMessage.SettingsTypeEnum.StationAttributes
                    Console.WriteLine("{0} Received service notification to reload Station Attributes  '{1}'", _
                                            ToFixedFormat(Date.Now, DateFormatEnum.dfYYYYMMDDHHMMSSFFF),
                                            sm.ToString)
                    Try
                        With My.Application.MyriadDatabase

                            ' get all of them in one go so no DB race conditions
                            Await .CacheAllStationAttributesAsync

                        End With

                        ' This line is reached only if the cache call completed without throwing.
                        Console.WriteLine("{0} Reloaded all Station Attributes '{1}'", _
                                            ToFixedFormat(Date.Now, DateFormatEnum.dfYYYYMMDDHHMMSSFFF),
                                            sm.ToString)
                    Catch ex As Exception
                        ___BRDebug.ReportError("reloading Station Attributes", ex, True)
                        Console.ForegroundColor = ConsoleColor.Yellow
                        Console.WriteLine(sm.ToString)
                        Console.ResetColor()
                    End Try

                ' Connection changes are only logged; nothing is reloaded, so they take effect
                ' after a restart.
                Case SettingsChangedMessage.SettingsTypeEnum.StationConnections
                    Console.WriteLine("{0} Received service notification to reload Station Connections  '{1}' - restart needed", _
                                            ToFixedFormat(Date.Now, DateFormatEnum.dfYYYYMMDDHHMMSSFFF),
                                            sm.ToString)
                    ' not currently implemented but also doing so might be chanllenging!

                Case SettingsChangedMessage.SettingsTypeEnum.AzureMessaging
                    Console.WriteLine("{0} Received service notification to reload Azure Settings  '{1}' - restart needed", _
                                                                   ToFixedFormat(Date.Now, DateFormatEnum.dfYYYYMMDDHHMMSSFFF),
                                                                   sm.ToString)

                    ' Reconnects to Azure storage using the shared profile name and the vault
                    ' tenant id, app id and password, which refreshes
                    ' AzureMethods.AzureStorage.CurrentSettings used below.
                    Dim st As BooleanResult = Await(AzureMethods.AzureStorage.ConnectToAzureAsync(True,
                                                                                                  My.Application.SharedSettings.ProfileName,
                                                                                                  AzureInfo.GetVaultTenantId(),
                                                                                                  AzureInfo.GetVaultAppId(),
                                                                                                  AzureInfo.GetVaultPassword(),
                                                                                                  True))

                    ' The st?. form lets a Nothing result print without throwing. Exiting here
                    ' leaves the API keys and the database settings with their previous values.
                    If st Is Nothing OrElse st.Result = False Then
                        Console.ForegroundColor = ConsoleColor.Red
                        Console.WriteLine(st?.FailOrExceptionMessage)
                        Console.ResetColor()
                        Exit Sub
                    End If

                    ' The new AzureMethods.AzureStorage.CurrentSettings will have the API info so we copy across into the other required settings and reload database settings
                    My.Application.PlayoutSettings.Connections.RequireOpenApiReadKey = True
                    ' The first read key is taken. If PlayoutAPIKeys, OpenApi or ReadKeys is
                    ' Nothing, or the list is empty, the key becomes Nothing even though it is now
                    ' marked as required.
                    My.Application.PlayoutSettings.Connections.OpenApiReadKey =
                        AzureMethods.AzureStorage.CurrentSettings.PlayoutAPIKeys?.OpenApi?.ReadKeys? _
                            .FirstOrDefault?.Value
                    My.Application.PlayoutSettings.Connections.RequireOpenApiWriteKey = True
                    ' The write key follows the same rule: the first entry, or Nothing if any part
                    ' of the chain is missing or empty.
                    My.Application.PlayoutSettings.Connections.OpenApiWriteKey =
                        AzureMethods.AzureStorage.CurrentSettings.PlayoutAPIKeys?.OpenApi?.WriteKeys? _
                            .FirstOrDefault?.Value
                    Console.WriteLine("Reloading Database Settings after Azure Settings reload")
                    ' The database settings are reloaded only after both keys have been copied
                    ' across.
                    Await My.Application.MyriadDatabase.ReloadSettingsAsync(True)

                Case SettingsChangedMessage.SettingsTypeEnum.DirectoryCache
                    Console.WriteLine("{0} Received service notification to reload Directory Settings  '{1}'", _
                                            ToFixedFormat(Date.Now, DateFormatEnum.dfYYYYMMDDHHMMSSFFF),
                                            sm.ToString)
                    ' The null-conditional call skips the reload when no directory database
                    ' exists.
                    My.Application.DirectoryDatabase?.ReadSettings(True)
                Case SettingsChangedMessage.SettingsTypeEnum.DatabaseSettings

                    Console.WriteLine("{0} Received service notification to reload Database Settings  '{1}'", _
                                            ToFixedFormat(Date.Now, DateFormatEnum.dfYYYYMMDDHHMMSSFFF),
                                            sm.ToString)
                    Try
                        ' A fresh connection is opened just for this load, and the Using block
                        ' disposes it once LoadSettings returns or throws.
                        Using dbconn As SqlClient.SqlConnection = Await My.Application.MyriadDatabase.GetNewDbConnectionAsync(False)
                            ' LoadSettings reports failure by returning False, printed in red,
                            ' while exceptions go to the Catch below.
                            If My.Application.MyriadDatabase.DatabaseSettings.LoadSettings(dbconn) Then
                                Console.WriteLine("{0} Reloaded Database Settings '{1}'", _
                                                                ToFixedFormat(Date.Now, DateFormatEnum.dfYYYYMMDDHHMMSSFFF),
                                            sm.ToString)
                            Else
                                Console.ForegroundColor = ConsoleColor.Red
                                Console.WriteLine("{0} FAILED to reload Database Settings '{1}'", _
                                                                ToFixedFormat(Date.Now, DateFormatEnum.dfYYYYMMDDHHMMSSFFF),
                                            sm.ToString)
                                Console.ResetColor()
                            End If
                        End Using

                    Catch ex As Exception
                        ___BRDebug.ReportError("reloading Database Settings", ex, True)
                        Console.ForegroundColor = ConsoleColor.Yellow
                        Console.WriteLine(sm.ToString)
                        Console.ResetColor()
                    End Try
                Case SettingsChangedMessage.SettingsTypeEnum.StationSettings
                    Console.WriteLine("{0} Received service notification to reload Station Settings  '{1}'", _
                                            ToFixedFormat(Date.Now, DateFormatEnum.dfYYYYMMDDHHMMSSFFF),
                                            sm.ToString)

                    Try
                        ' SettingsReference from the message picks which station's settings are
                        ' refreshed. A False result is printed as a failure in red, separately
                        ' from exceptions.
                        If My.Application.MyriadDatabase.RefreshStationSettings( _
                                sm.SettingsReference, True) Then

                            Console.WriteLine("{0} Reloaded Station Settings '{1}'", _
                                                            ToFixedFormat(Date.Now, DateFormatEnum.dfYYYYMMDDHHMMSSFFF),
                                            sm.ToString)
                        Else
                            Console.ForegroundColor = ConsoleColor.Red
                            Console.WriteLine("{0} FAILED to reload Station Settings '{1}'", _
                                                            ToFixedFormat(Date.Now, DateFormatEnum.dfYYYYMMDDHHMMSSFFF),
                                            sm.ToString)
                            Console.ResetColor()
                        End If

                    Catch ex As Exception
                        ' Exceptions from the refresh are reported separately from a False result
                        ' and then echoed in yellow, as in the other branches.
                        ___BRDebug.ReportError("reloading Station Settings", ex, True)
                        Console.ForegroundColor = ConsoleColor.Yellow
                        Console.WriteLine(sm.ToString)
                        Console.ResetColor()
                    End Try
            End Select
        End If
    End Sub

End Class
