' Server hub methods let a remote client read schedule data (per-category item counts, rule sets
' and new station rules) and delete a news bulletin. Each method finds the caller's
' RemoteConnection from the SignalR connection id and checks the feature or permission flags it
' needs. It then calls that connection's database objects and wraps the outcome in a result
' object. Any exception is caught and returned inside that result instead of reaching the client.
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Schedule
Imports GaldeLio.MyriadDatabaseCore6.Schedule.Storage
Imports GaldeLio.MyriadDatabaseCore6.News.Enums
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports GaldeLio.Multimedia6
Imports DatabaseResources = GaldeLio.MyriadRemote6.Serverd.My.Resources.DatabaseResources
Imports RESStringResources = GaldeLio.MyriadRemote6.Serverd.My.Resources.RESStringResources
Imports PlayoutStringResources = GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

#Region "Schedule"

    ''' <summary>
    ''' Returns the cached per-category item counts for a station, without the schedule-management
    ''' check the other schedule methods make.
    ''' </summary>
    Public Async Function ReadStationsItemCounts(stationId As Integer) As Task(Of ObjectResult(Of List(Of ItemCountStructure))) Implements IConnectionSr.ReadStationsItemCounts

        Try

            Dim cl As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            cl.UpdateMessageReceivedDate()

            ' A negative id falls back to the connection's station, then to its attributes
            ' station, e.g. -1 with StationId -1 and AttributesStationId 3 gives 3.
            If stationId < 0 Then stationId = cl.StationId
            If stationId < 0 Then stationId = cl.AttributesStationId

            ' The counts dictionary is looked up by the id returned here, so the id is mapped
            ' before the lookup.
            stationId = cl.MyriadDatabase.GetStationAttributesId(stationId)

            Dim itemCounts As List(Of ItemCountStructure) = Nothing
            ' A station with no entry gives a Nothing list with a not-found message, not an
            ' exception.
            If cl.MyriadDatabase.ScheduleStorage.AllStationsItemCountPerCategory.TryGetValue(stationId, itemCounts) Then
                Return New ObjectResult(Of List(Of ItemCountStructure))(itemCounts)
            Else
                Return New ObjectResult(Of List(Of ItemCountStructure))(Nothing,
                                                                        DatabaseResources.StationCouldNotBeFoundText)
            End If


        Catch ex As Exception
            ' This also catches a failed connection lookup, so the client gets the exception in
            ' the result.
            ReportError("couldn't find connection", ex)
            Return New ObjectResult(Of List(Of ItemCountStructure))(ex)
        End Try

    End Function

    Public Async Function ReadRuleSets(stationId As Integer, itemType As MediaItemTypes, setType As Rules.RuleSet.SetTypeEnum, setReference? As Integer, attributeNumber? As Integer, ensureHasAllRules As Boolean) As Task(Of ObjectResult(Of List(Of Rules.RuleSet))) Implements IConnectionSr.ReadRuleSets
        Try

            Dim cl As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            cl.UpdateMessageReceivedDate()

            ' Stops before logging or reading when the connection lacks remote schedule
            ' management.
            If Not cl.CanRemoteManageSchedule Then
                Logging.Append("Does not have Manage Schedule feature")
                Return New ObjectResult(Of List(Of Rules.RuleSet))(Nothing, RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
            End If
            ' A Nothing setReference formats as an empty value in this log text.
            cl.AddToLog(String.Format(PlayoutStringResources.ReadingRuleSetValueText, setReference), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)

            ' Only the connection's station is used as the fallback here, with no
            ' attributes-station step.
            If stationId < 0 Then stationId = cl.StationId

            ' Every filter argument goes to the storage call unchanged.
            Dim ruleSets As List(Of Rules.RuleSet) = Await cl.MyriadDatabase.ScheduleStorage.ReadRuleSetsAsync(stationId, itemType, setType, setReference, attributeNumber, ensureHasAllRules, True)
            Return New ObjectResult(Of List(Of Rules.RuleSet))(ruleSets)


        Catch ex As Exception
            ReportError("couldn't find connection", ex)
            Return New ObjectResult(Of List(Of Rules.RuleSet))(ex)
        End Try

    End Function

    Public Async Function GetNewStationRules(stationId As Integer, setToDefaults As Boolean) As Task(Of ObjectResult(Of Rules.StationRules)) Implements IConnectionSr.GetNewStationRules
        Try

            Dim cl As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            cl.UpdateMessageReceivedDate()

            If Not cl.CanRemoteManageSchedule Then
                Logging.Append("Does not have Manage Schedule feature")
                Return New ObjectResult(Of Rules.StationRules)(Nothing, RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
            End If

            If stationId < 0 Then stationId = cl.StationId
            ' Whether crossfade is enabled is read first so the new rules are built with that
            ' setting.
            Dim allowCrossfade As Boolean = Await cl.MyriadDatabase.IsStationFeatureEnabledAsync(stationId, Stations.EnablerCodeFeaturesFlags.Crossfade_Feature)

            Dim newRules = cl.MyriadDatabase.ScheduleStorage.GetNewStationRules(stationId, allowCrossfade, setToDefaults)
            Return New ObjectResult(Of Rules.StationRules)(newRules)


        Catch ex As Exception
            ReportError("couldn't find connection", ex)
            Return New ObjectResult(Of Rules.StationRules)(ex)
        End Try

    End Function

#End Region

#Region "News"

    Public Async Function DeleteNewsBulletin(reference As Integer) As Task(Of BooleanResult)
        Try

            Dim cl As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            ' Object.Equals with True counts a Nothing anywhere in this chain as no edit
            ' permission. The check runs before UpdateMessageReceivedDate, so a rejected call does
            ' not update that date.
            If Not Object.Equals(cl.MyriadDatabase?.CurrentUser?.MyriadPermissions?.News?.CanEditStories, True) Then
                cl.AddToLog(String.Format(PlayoutStringResources.DeleteBulletinValueRejectedNoEditPermissionText, reference), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Warning)
                Return New BooleanResult(False, PlayoutStringResources.NoPermissionsToEditBulletinsText)
            End If

            cl.UpdateMessageReceivedDate()

            ' The News feature and an open news database are both required before deletion is
            ' tried.
            If Not cl.CanRemoteAccessMyriadNews Then
                Logging.Append("Does not have Myriad News feature")
                Return New BooleanResult(False, RESStringResources.StationNotEnabledForRemoteMyriadNewsAccessText)
            End If

            If cl.MyriadNewsDatabase Is Nothing Then
                Return New BooleanResult(False, PlayoutStringResources.NoNewsDatabaseOpenText)
            End If

            Dim result As BooleanResult = Await cl.MyriadNewsDatabase.DeleteBulletinAsync(reference)
            ' A Nothing result or a False Result skips the callback, and the result is returned as
            ' it is.
            If result?.Result Then
                ' A failure in the change callback is swallowed, so a completed deletion is still
                ' reported as its database result.
                Try
                    TriggerNewsCallback(reference, NewsItemTypeEnum.Bulletin, ICallbackSr.NewsItemChangeTypeEnum.Deleted, Nothing)
                Catch ex As Exception
                End Try
            End If
            Return result


        Catch ex As Exception
            ' Unlike the schedule methods, this logs the error text from the string resources.
            ReportError(RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New BooleanResult(ex)
        End Try

    End Function

#End Region

End Class
