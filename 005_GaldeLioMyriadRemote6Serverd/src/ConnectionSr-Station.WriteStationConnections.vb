Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.DataStructures
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.Common6

Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of GaldeLio.MyriadRemote6.Core.ICallbackSr)
    Implements IScheduleSr
    Implements IDatabaseSr

#Region "Stations"

#Region "Settings"

#Region "Connections"

    ''' <summary>
    ''' Replaces a station's connection settings from a JSON array sent by the client. Checks run in
    ''' this order: remote administration, login, CanEditDatabaseSettings, station existence, then a
    ''' station enabler code with at least one of AnywherePlus, AnywherePro or AnywhereNews set. The
    ''' first failing check returns a false result before anything is written. Any exception,
    ''' including a rejected JSON type name, is caught below and returned as a failed result.
    ''' </summary>
    Public Async Function WriteStationConnections(stationId As Integer, jConnections As Newtonsoft.Json.Linq.JArray) As System.Threading.Tasks.Task(Of BooleanResult)

        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            With connection

                .UpdateMessageReceivedDate()

                If Not .CanRemoteAdminister Then
                    connection.AddToLog(My.Resources.PlayoutStringResources.RejectedWriteConnectionsRemoteAdminNotEnabledText, AppLogItemStruct.SourceTypeEnum.Remote, GaldeLio.MyriadRemote6.Core.RemoteLogging.LoggingLevelEnum.Normal)
                    Return New BooleanResult(False, My.Resources.RemoteResources.RemoteAdminFeaturesNotEnabledErrorText)
                End If

                If .MyriadUser Is Nothing OrElse .MyriadUser.MyriadPermissions Is Nothing OrElse .MyriadUser.MyriadPermissions.General Is Nothing Then
                    Return New BooleanResult With {.FailMessage = My.Resources.GeneralResources.NotLoggedInText}
                End If

                If Not .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
                    ___BRDebug.Append("Doesn't have CanEditDatabaseSettings permissions")
                    Return New BooleanResult(False, My.Resources.PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText)
                End If

                ' The station record is needed later for its family settings station id and for
                ' its text in the log entry.
                Dim station As StationInfo = Await .MyriadDatabase.ReadStationInfoAsync(stationId, True)

                If station Is Nothing Then
                    ___BRDebug.Append($"Station {stationId} does not exist")
                    Return New BooleanResult(False, String.Format(My.Resources.PlayoutStringResources.StationValueDoesNotExistInThisDatabaseText, stationId))
                End If

                Dim enablerCodeInfo As Stations.StationEnablerCodeInfo = Await .MyriadDatabase.ReadStationEnablerCodeAsync(stationId, True, False, True)

                ' A missing enabler code record is treated the same as one with none of the three
                ' flags set.
                If enablerCodeInfo Is Nothing OrElse Not (enablerCodeInfo.AnywherePlus Or enablerCodeInfo.AnywherePro Or enablerCodeInfo.AnywhereNews) Then
                    connection.AddToLog(My.Resources.PlayoutStringResources.RejectedWriteStationSettingsRemoteAdminNotEnabledText, AppLogItemStruct.SourceTypeEnum.Remote, GaldeLio.MyriadRemote6.Core.RemoteLogging.LoggingLevelEnum.Normal)
                    Return New BooleanResult(False, My.Resources.RemoteResources.RemoteAdministrationFeaturesAreNotEnabledForThisStation)
                End If

                ' TypeNameHandling.Auto lets each array element name its concrete settings
                ' subclass, so one list can hold mixed connection kinds. The binder below limits
                ' which names are accepted.
                Dim serializer As New Newtonsoft.Json.JsonSerializer With {
                        .TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto,
                        .SerializationBinder = New SettingsTypeBinder()
                    }

                ' A JSON null deserialises to Nothing and is rejected. An empty array passes
                ' through and is handed to the write as an empty list.
                Dim connections As List(Of SettingsBase) = jConnections.ToObject(Of List(Of SettingsBase))(serializer)

                If connections Is Nothing Then
                    Return New BooleanResult With {.FailMessage = My.Resources.PlayoutStringResources.NoConnectionsWereSuppliedText}
                End If

                For Each connectionSetting In connections

                    ' Copied so that the lambda below compares against this element rather than
                    ' the changing loop variable.
                    Dim closureConnectionSetting As SettingsBase = connectionSetting

                    ' Connections are stored under the family settings station, which can differ
                    ' from the requested station id.
                    connectionSetting.StationId = station.FamilySettingsStationId

                    ' An unset number (zero or negative) becomes one more than the highest number
                    ' among the other elements, and this includes numbers already assigned earlier
                    ' in this loop. With 3, 0, 5 the zero becomes 6. With 0, 0 the first becomes 1
                    ' and the second 2. With no other elements FirstOrDefault yields 0, so a lone
                    ' entry gets 1.
                    If connectionSetting.ConnectionNumber <= 0 Then
                        connectionSetting.ConnectionNumber = connections.Where(Function(c) c IsNot closureConnectionSetting).OrderByDescending(Function(c) c.ConnectionNumber).Select(Function(c) c.ConnectionNumber).FirstOrDefault + 1
                    End If
                Next

                ' Written for the family settings station, which matches the StationId set on each
                ' element above.
                Dim writeResult = Await DbCoreShared.WriteStationConnectionsAsync(.MyriadDatabase, station.FamilySettingsStationId, connections)

                ' A Nothing result counts as failure here: it skips the refresh and publishing and
                ' is returned unchanged.
                If writeResult?.Result Then

                    connection.AddToLog(String.Format(My.Resources.PlayoutStringResources.WrittenStationConnectionsValueText, station.ToString), AppLogItemStruct.SourceTypeEnum.Remote, GaldeLio.MyriadRemote6.Core.RemoteLogging.LoggingLevelEnum.Normal)

                    ' Both this session's database and the engine's internal database reload their
                    ' settings, so later reads in either see the new connections. The refresh uses
                    ' the requested station id, not the family one.
                    .MyriadDatabase.RefreshStationSettings(stationId, True)

                    RemoteEditEngine.Current.InternalMyriadDatabase.RefreshStationSettings(stationId, True)

                    ' Other services are notified only when a messaging provider is configured.
                    ' The message carries the requested station id.
                    If RemoteEditEngine.Current.AzureMessagingProvider IsNot Nothing Then
                        Await RemoteEditEngine.Current.AzureMessagingProvider.SendTopicMessageAsync(New MyriadCore6.ServiceMessaging.TopicStructure(MyriadCore6.ServiceMessaging.TopicStructure.TopicEnum.StationSettings), New MyriadDatabaseCore6.Messaging.SettingsChangedMessage With {.SettingsType = MyriadDatabaseCore6.Messaging.SettingsChangedMessage.SettingsTypeEnum.ConnectionSettings, .SettingsReference = stationId})
                    End If

                End If

                ___BRDebug.Append($"Result {writeResult?.ToString}")
                Return writeResult
            End With

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(ex)
        End Try

    End Function

    ''' <summary>
    ''' Accepts only JSON type names from the assembly that defines SettingsBase, or types derived
    ''' from SettingsBase. A name that resolves to Nothing or to any other type throws
    ''' JsonSerializationException. WriteStationConnections catches that exception and returns a
    ''' failed result.
    ''' </summary>
    Private Class SettingsTypeBinder
        Inherits Newtonsoft.Json.Serialization.DefaultSerializationBinder

        Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
            Dim boundType As Type = MyBase.BindToType(assemblyName, typeName)
            If boundType Is Nothing OrElse Not (boundType.Assembly Is GetType(SettingsBase).Assembly OrElse GetType(SettingsBase).IsAssignableFrom(boundType)) Then
                Throw New Newtonsoft.Json.JsonSerializationException($"Type {typeName} is not permitted.")
            End If
            Return boundType
        End Function
    End Class

#End Region

#End Region

#End Region

#Region "Credentials"

    ''' <summary>
    ''' Returns one stored credential by reference after the same remote-administration, login and
    ''' CanEditDatabaseSettings checks used by the connection writer. Each failed check returns a
    ''' result that carries only a fail message. The storage's own result, success or failure, is
    ''' returned unchanged.
    ''' </summary>
    Public Async Function ReadCredential(reference As Integer) As System.Threading.Tasks.Task(Of ObjectResult(Of MyriadDatabaseCore6.Credentials.Credential)) Implements GaldeLio.MyriadPlayoutCore6.ICredentialsSr.ReadCredential

        Try
            With RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
                .UpdateMessageReceivedDate()

                If Not .CanRemoteAdminister Then
                    .AddToLog(My.Resources.RESStringResources.RejectedReadingCredentialsRemoteAdministrationNotEnabledText, AppLogItemStruct.SourceTypeEnum.Remote, GaldeLio.MyriadRemote6.Core.RemoteLogging.LoggingLevelEnum.Normal)
                    Return New ObjectResult(Of MyriadDatabaseCore6.Credentials.Credential) With {.FailMessage = My.Resources.RemoteResources.RemoteAdminFeaturesNotEnabledErrorText}
                End If

                If .MyriadUser Is Nothing OrElse .MyriadUser.MyriadPermissions Is Nothing OrElse .MyriadUser.MyriadPermissions.General Is Nothing Then
                    Return New ObjectResult(Of MyriadDatabaseCore6.Credentials.Credential) With {.FailMessage = My.Resources.GeneralResources.NotLoggedInText}
                End If

                If Not .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
                    ___BRDebug.Append("Doesn't have CanEditDatabaseSettings permissions")
                    Return New ObjectResult(Of MyriadDatabaseCore6.Credentials.Credential) With {.FailMessage = My.Resources.DatabaseResources.UserNotAuthorisedToReadCredentialsErrorText}
                End If

                Dim credential As ObjectResult(Of MyriadDatabaseCore6.Credentials.Credential) = Await .MyriadDatabase.CredentialsStorage.ReadCredentialAsync(reference)

                ___BRDebug.Append($"Result {credential?.ToString}")
                Return credential
            End With

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of MyriadDatabaseCore6.Credentials.Credential)(ex)
        End Try

    End Function

#End Region

End Class
