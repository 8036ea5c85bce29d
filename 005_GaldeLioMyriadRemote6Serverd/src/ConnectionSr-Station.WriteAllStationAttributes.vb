' Replaces a station's stored attributes with a supplied set through a hub call. It first checks
' that the calling connection allows remote administration and that the user is logged in with
' permission to edit station attributes. Attributes are handled in groups by item type and then by
' attribute type. For each group the current rows are read, rows with no exact match are deleted
' and every supplied row is written, all on one shared database connection. It then stores a
' last-modified date and logs a history event, throttled per connection. Failures return a false
' BooleanResult carrying a message.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.Directory6

Partial Public Class ConnectionSr
	Inherits Hub(Of ICallbackSr)
	Implements IVoiceTracksSr, ICredentialsSr, IDatabaseSr, IFavouritesSr, INewsSr, INewsSr6, IOcpSr, IPlayHistorySr, IPlayoutManager,
		IReportsSr, IAnalysisSr, ISessionSr, IStationSr, ITasksSr, IConnectionSr, MyriadPlayoutCore6.Connections.RES.IDirectorySr, IImporterGroupsSr, MyriadPlayoutCore6.Connections.RES.ILogSr, MyriadPlayoutCore6.Connections.RES.IMediaSr, MyriadPlayoutCore6.Connections.RES.IScheduleSr, ISecuritySr


	Public Async Function WriteAllStationAttributes(stationId As Int32, allAttributes As List(Of StationAttribute), setLastModifiedDateUtc As Date) As Task(Of BooleanResult) Implements IStationSr.WriteAllStationAttributes
		Debug.EnterMethod2()

		' Only a null list is rejected. An empty list passes, changes no rows, but still stores
		' the last-modified date and may log history.
		If allAttributes Is Nothing Then
			Debug.ExitMethod2(, "No attributes")
			Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoAttributesSuppliedText)
		End If

		Try
			' Both names refer to the same connection object. If the lookup gives Nothing, the
			' next line throws and the Catch block returns the error.
			Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId), rc = remoteConnection
			rc.UpdateMessageReceivedDate()
			If Not rc.CanRemoteAdminister Then
				remoteConnection.AddToLog(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RejectedWriteStationSettingsRemoteAdminNotEnabledText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.High)
				Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.RemoteResources.RemoteAdminFeaturesNotEnabledErrorText)
			End If

			' The null-conditional chain treats a missing user, permissions object or general
			' permissions as not logged in.
			If rc.MyriadUser?.MyriadPermissions?.General Is Nothing Then
				Dim logString = "Not logged in"
				Debug.Append(logString, DebugMode.High)
				Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotLoggedInText)
			End If

			If rc.MyriadUser.MyriadPermissions.General.CanEditStationAttributes = False Then
				Dim logString = "Doesn't have CanEditStationAttributes permissions"
				Debug.Append(logString, DebugMode.High)
				Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionsToEditStationAttributesText)
			End If

			rc.AddToLog(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.WritingStationAttributesText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.None)

			Dim lMyriadDatabase = rc.MyriadDatabase
			Using cn As SqlConnection = Await lMyriadDatabase.GetNewDbConnectionAsync(False)

				' Each inner pass covers exactly one item type and attribute type pair. For
				' example, supplied keys (A,1), (A,2) and (B,1) give three read, delete and write
				' cycles.
				For Each ItemType In (From a As StationAttribute In allAttributes Select aItemType = a.ItemType).Distinct.ToList()
					For Each attributeType In (From a As StationAttribute In allAttributes Where a.ItemType = ItemType Select aAttributeType = a.AttributeType).Distinct().ToList()
						Dim suppliedAttributes = (From a As StationAttribute In allAttributes Where a.ItemType = ItemType AndAlso a.AttributeType = attributeType Order By a.AttributeNumber).ToList()

						' If the read returns Nothing the method returns at once. Groups already
						' processed keep their changes, as nothing here rolls them back.
						Dim currentAttributes = Await lMyriadDatabase.ReadStationAttributesAsync(stationId, ItemType, attributeType, True)

						If currentAttributes Is Nothing Then
							Debug.Append("failed to read current attributes to update", DebugMode.High)
							Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ExistingAttributesCouldNotBeReadToUpdateText)
						End If

						For Each currentAttribute In currentAttributes
							' A row survives only if all five fields match a supplied item,
							' including StationId. Supplied items still hold the caller's
							' StationId here, since it is overwritten only in the write loop
							' below.
							If Not (From a As StationAttribute In suppliedAttributes Where a.StationId = currentAttribute.StationId AndAlso a.ItemType = currentAttribute.ItemType AndAlso a.AttributeType = currentAttribute.AttributeType AndAlso a.AttributeNumber = currentAttribute.AttributeNumber AndAlso a.AttributeValue = currentAttribute.AttributeValue).Any() Then
								'Need to delete
								Dim deleted = Await lMyriadDatabase.DeleteStationAttributeByCnAsync(cn, currentAttribute, True)
								If Not deleted Then
									Debug.Append($"failed to remove current attribute '{currentAttribute.ToString()}'", DebugMode.High)
									Return New BooleanResult(False, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ExistingAttributeValueCouldNotBeRemovedText, currentAttribute.ToString()))
								End If
							End If
						Next

						' Every supplied item is written, including those that matched an existing
						' row, in ascending AttributeNumber order. Setting StationId changes the
						' caller's own objects.
						For Each thisAttribute In suppliedAttributes
							thisAttribute.StationId = stationId
							Dim written = lMyriadDatabase.WriteStationAttributeByCn(cn, thisAttribute, True)
							If Not written Then
								Debug.Append($"failed to write attribute '{thisAttribute.ToString()}'", DebugMode.High)
								Return New BooleanResult(False, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.AttributeValueCouldNotBeWrittenToTheDatabaseText, thisAttribute.ToString()))
							End If
						Next
					Next
				Next
			End Using

			' An unset Date equals Nothing, so the current UTC time is used instead.
			If setLastModifiedDateUtc = Nothing Then setLastModifiedDateUtc = Date.UtcNow
			lMyriadDatabase.WriteStationAttributesLastModifiedDate(setLastModifiedDateUtc)

			lMyriadDatabase = Nothing

			' For the same station, writes at 10:00:00 and 10:00:15 log once. A write at 10:00:25
			' logs again, because the stored time only moves when an event is logged. A write for
			' a different station logs at once.
			If rc.LastStationAttributesWrittenStationId <> stationId OrElse rc.LastStationAttributesWrittenDateUtc = Nothing OrElse Date.UtcNow > rc.LastStationAttributesWrittenDateUtc.AddSeconds(20) Then
				rc.LastStationAttributesWrittenStationId = stationId
				rc.LastStationAttributesWrittenDateUtc = Date.UtcNow

				' Logged through remoteConnection, because the local database reference was
				' cleared above.
				remoteConnection.MyriadDatabase.LogActionToHistory(New EventItem(2001, 52,
				remoteConnection.StationName, "",
				DirectoryEventStatusEnum.LogicEvent), stationId)
			End If

			Return BooleanResult.TrueResult()
		Catch ex As Exception
			' Exceptions are reported and returned inside the result rather than rethrown.
			Debug.ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
			Return New BooleanResult(ex)
		Finally
			' Runs on every return path, including the early permission returns, so the exit trace
			' always pairs with EnterMethod2.
			Debug.ExitMethod2()
		End Try
	End Function
End Class
