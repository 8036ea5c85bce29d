#If Not DEBUG Then
Imports System.Diagnostics.CodeAnalysis
#End If
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class ConnectionSr


#Region " Station Rules "


    ''' <summary>
    ''' Writes station rules
    ''' </summary>
    ''' <param name="jRules"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
#If Not Debug Then
    <SuppressMessage("Microsoft.Design", "CA1001")>
#End If
    Public Async Function WriteStationRulesWithFlags(jRules As JObject, flags As GaldeLio.MyriadDatabaseCore6.Schedule.Storage.WriteFlags) As Task(Of IntegerResult) Implements ISecuritySr.WriteStationRulesWithFlags
        ' EnterMethod2 here pairs with ExitMethod2 on every exit. The null-rules return sits
        ' before the Try, so it calls ExitMethod2 itself. Every return inside the Try relies on
        ' the Finally block instead.
        Const EnterMethodName = "WriteStationRulesWithFlags"
        Const context As DebugMode = DebugMode.Schedule
        EnterMethod2(context, "rules", EnterMethodName)

        If jRules Is Nothing Then
            ExitMethod2(context, "No rules", EnterMethodName)
            Return New IntegerResult(0, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoRulesSuppliedText)
        End If

        Try
            ' From here on, any exception (a failed lookup, a refused JSON type, a storage error)
            ' reaches the Catch below and comes back as a failed IntegerResult of 0, never thrown
            ' to the client.
            Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)

            With connection
                .UpdateMessageReceivedDate()

                If Not .CanRemoteManageSchedule Then
                    Append("Does not have Manage Schedule feature", context)
                    Return New IntegerResult(0, Core.My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
                End If

                ' A missing user, permission set or log-permission object all read as not logged
                ' in. This check must stay above the next one, which dereferences the same chain
                ' without null guards.
                If .MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                    Append("Not logged in", context)
                    Return New IntegerResult(0, Localisation.My.Resources.GeneralResources.NotLoggedInText)
                End If

                If Not .MyriadUser.MyriadPermissions.General.CanEditScheduleClocks Then
                    Append("Doesn't have CanEditScheduleClocks permissions", context)
                    Return New IntegerResult(0, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionsToEditStationRulesText)
                End If

                ' we need to break the json down to original type
                Dim c As New JsonSerializer

                ' Auto type-name handling lets the client's JSON name concrete subtypes. The
                ' binder below limits those names to types from GaldeLio assemblies.
                c.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto
                c.SerializationBinder = New LibraryTypesBinder()

                ' Reads the JObject through a JTokenReader, so the client's tokens are turned into
                ' objects without first being written back out as text.
                Dim rules = c.Deserialize(Of GaldeLio.MyriadDatabaseCore6.Schedule.Rules.StationRules)(New JTokenReader(jRules))

                If rules Is Nothing Then
                    Append("No rules", context)
                    Return New IntegerResult(0, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoRulesSuppliedText)
                End If

                Append("rules" & rules.RulesReference, context)

                ' The subscription cap is checked only when RulesReference is 0 and a maximum is
                ' configured. For example, with a maximum of 3, an enabled count of 3 refuses the
                ' write and 2 lets it through. A count of 0 never refuses, even with a maximum of
                ' 0.
                If rules.RulesReference = 0 AndAlso .MaxStationRulesCount.HasValue Then
                    Dim count = Await .MyriadDatabase.ScheduleStorage.ReadNumberEnabledScheduledElementsAsync(GaldeLio.MyriadDatabaseCore6.Schedule.Storage.ScheduleElementTypeEnum.StationRules, .StationId)
                    If count IsNot Nothing AndAlso count.Result > 0 AndAlso count.Result >= .MaxStationRulesCount.Value Then
                        Append("Reached Max Station Rules", context)
                        Return New IntegerResult(0, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReachedMaxStationRulesSetsSubscriptionAllowsCannotMakeAnyChangesText, .MaxStationRulesCount.Value))
                    End If
                End If

                ' Read before the write, so the default check further down compares against the
                ' sets as they were before this write. This uses the station from the rules, not
                ' the connection's station.
                Dim elements = Await .MyriadDatabase.ScheduleStorage.ReadScheduleElementsAsync(GaldeLio.MyriadDatabaseCore6.Schedule.Storage.ScheduleElementTypeEnum.StationRules, rules.StationId, False, Nothing, True)
                ' Logged before writing, so an attempted write is recorded even when it fails.
                .AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.WritingStationRulesValueText, rules.RulesReference, rules.RulesName), AppLogItemStruct.SourceTypeEnum.MyriadRemote)

                Dim result = .MyriadDatabase.ScheduleStorage.WriteStationRules(rules, flags)

                ' After a successful write of rules marked default, this looks for another set
                ' with a different reference that is still flagged default. Only if one exists is
                ' this reference set as the default. For example, saving default set 5 while set 2
                ' is default triggers the call; saving set 5 when only 5 is default does not.
                If CommonMethods.IsSuccess(result) AndAlso rules.IsDefault AndAlso elements.
                    Where(Function(element) DirectCast(element, GaldeLio.MyriadDatabaseCore6.Schedule.Rules.StationRulesInformation).IsDefault AndAlso
                              DirectCast(element, GaldeLio.MyriadDatabaseCore6.Schedule.Rules.StationRulesInformation).RulesReference <> rules.RulesReference).
                    FirstOrDefault() IsNot Nothing Then
                    Await connection.MyriadDatabase.ScheduleStorage.SetStationRulesAsDefaultAsync(rules.StationId, rules.RulesReference, True)
                End If

                ' The replication stamp is set for the rules' station, and whether or not the
                ' write succeeded.
                If connection.IsReplicationClient() Then
                    ' stops local coms creating another task
                    connection.MyriadDatabase?.GetStationSettings(rules.StationId, True)?.SetLastScheduleReplicationDate(Date.UtcNow)
                End If

                ' A null result reads as False here, so it takes the failure branch. A success
                ' returns the rules' reference, read after the write.
                If result?.Result Then
                    Return New IntegerResult(rules.RulesReference)
                Else
                    Return New IntegerResult(result)
                End If
            End With
        Catch ex As Exception
            ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New IntegerResult(0, ex)
        Finally
            ExitMethod2(context, "", EnterMethodName)
        End Try
    End Function

    ''' <summary>Binds the type names that a client's JSON carries only to the GaldeLio libraries' types; any other type is refused.</summary>
    Private Class LibraryTypesBinder
        Inherits Newtonsoft.Json.Serialization.DefaultSerializationBinder

        ''' <summary>
        ''' The base binder resolves the name first. An unresolved type, or one whose assembly
        ''' simple name does not begin with "GaldeLio." (an ordinal, case-sensitive match), throws.
        ''' The whole deserialization then fails. For example, a type from System.Private.CoreLib is
        ''' refused.
        ''' </summary>
        Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
            Dim boundType As Type = MyBase.BindToType(assemblyName, typeName)
            If boundType Is Nothing OrElse Not boundType.Assembly.GetName().Name.StartsWith("GaldeLio.", StringComparison.Ordinal) Then
                Throw New JsonSerializationException($"Type {typeName} is not permitted.")
            End If
            Return boundType
        End Function
    End Class


    ''' <summary>
    ''' Deletes a set of station rules - doesn't physically delete but flags as deleted
    ''' </summary>
    ''' <param name="rulesReference"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
#If Not Debug Then
    <SuppressMessage("Microsoft.Design", "CA1001")>
#End If
    Public Async Function DeleteStationRules(rulesReference As Integer) As Task(Of BooleanResult) Implements ISecuritySr.DeleteStationRules
        Const EnterMethodName = "DeleteStationRules"
        Const context As DebugMode = DebugMode.Schedule
        ' An integer reference needs no null check, so every return here is inside the Try and
        ' ended by the Finally block.
        EnterMethod2(context, "rulesReference" & rulesReference, EnterMethodName)

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)

            With connection
                .UpdateMessageReceivedDate()

                ' Same feature, login and permission order as the write method, but lacking
                ' CanEditScheduleClocks gives the clocks-permission message instead of the
                ' station-rules one.
                If Not .CanRemoteManageSchedule Then
                    Append("Does not have Manage Schedule feature", context)
                    Return New BooleanResult(False, Core.My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
                End If

                If .MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                    Append("Not logged in", context)
                    Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotLoggedInText)
                End If

                If Not .MyriadUser.MyriadPermissions.General.CanEditScheduleClocks Then
                    Append("Doesn't have CanEditScheduleClocks permissions", context)
                    Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DontHaveTheCorrectPermissionsToEditClocksText)
                End If

                ' Logged before deleting, so a failed delete still leaves a log entry.
                .AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DeletingStationRulesValueText, rulesReference), AppLogItemStruct.SourceTypeEnum.MyriadRemote)

                ' Deletes from the connection's own station; the client supplies only the
                ' reference. The storage result is returned unchanged, including its failure
                ' message.
                Dim result = Await .MyriadDatabase.ScheduleStorage.DeleteStationRulesAsync(.StationId, rulesReference)

                ' As in the write method, the replication stamp is set whether or not the delete
                ' succeeded.
                If connection.IsReplicationClient() Then
                    ' stops local coms creating another task
                    connection.MyriadDatabase?.GetStationSettings(.StationId, True)?.SetLastScheduleReplicationDate(Date.UtcNow)
                End If

                Return result
            End With
        Catch ex As Exception
            ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New BooleanResult(False, ex)
        Finally
            ExitMethod2(context, "", EnterMethodName)
        End Try
    End Function

    ''' <summary>
    '''  gets the default set of station rules
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
#If Not Debug Then
    <SuppressMessage("Microsoft.Design", "CA1001")>
#End If
    Public Async Function ReadDefaultStationRules(stationId As Integer) As Task(Of ObjectResult(Of GaldeLio.MyriadDatabaseCore6.Schedule.Rules.StationRules)) Implements ISecuritySr.ReadDefaultStationRules
        Const EnterMethodName = "ReadDefaultStationRules"
        Const context As DebugMode = DebugMode.Schedule
        EnterMethod2(context, "stationId" & stationId, EnterMethodName)
        ' Any exception, including a failed connection lookup, becomes an ObjectResult carrying
        ' the exception.
        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)

            connection.UpdateMessageReceivedDate()

            ' Unlike the write and delete methods, only the remote-schedule feature is checked
            ' here, with no login or permission check.
            If Not connection.CanRemoteManageSchedule Then
                Append("Does not have Manage Schedule feature", context)
                Return New ObjectResult(Of GaldeLio.MyriadDatabaseCore6.Schedule.Rules.StationRules)(Nothing, Core.My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
            End If

            ' Any negative id falls back to the connection's station. For example, -1 reads the
            ' connection's own station, while 0 is passed through unchanged.
            If stationId < 0 Then
                stationId = connection.StationId
            End If

            ' Logged after the fallback, so the entry names the station actually read.
            connection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReadingDefaultStationRulesValueText, stationId), AppLogItemStruct.SourceTypeEnum.MyriadRemote)

            Dim rules = Await connection.MyriadDatabase.ScheduleStorage.ReadDefaultStationRulesAsync(stationId, True)
            ' Whatever ReadDefaultStationRulesAsync returns, including Nothing, is wrapped as the
            ' result's value.
            Return New ObjectResult(Of GaldeLio.MyriadDatabaseCore6.Schedule.Rules.StationRules)(rules)
        Catch ex As Exception
            ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of GaldeLio.MyriadDatabaseCore6.Schedule.Rules.StationRules)(ex)
        Finally
            ' Ends the debug method that EnterMethod2 opened, on every path, including the early
            ' feature-check return.
            ExitMethod2(context, "", EnterMethodName)
        End Try
    End Function

#End Region

End Class
