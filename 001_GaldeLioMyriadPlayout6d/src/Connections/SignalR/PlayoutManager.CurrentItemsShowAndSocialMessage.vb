' Three playout operations: publishing the current and next log items, recording show information,
' and relaying a social message. Each one applies the same guards in the same order: input,
' authentication, open database, then selected station. Any failed guard returns a failed
' BooleanResult with a resource message. On success, each hands the data to the station's local
' engine or connection state and then forwards it to external links. The station's split manager
' is included among those links.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Connections.SignalR
Imports GaldeLio.Common6.MediaManagement
Imports GaldeLio.Common6.Utility6
Imports GaldeLio.MyriadPlayout6d.My.Resources
Imports GaldeLio.MyriadCore6.NowPlaying
Imports GaldeLio.MyriadCoreGrpc6.Playout
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AdvertBreaks
Imports GaldeLio.MyriadDatabaseCore6.AutomationTriggers
Imports GaldeLio.MyriadDatabaseCore6.LiveAssist
Imports GaldeLio.MyriadDatabaseCore6.MediaItems
Imports GaldeLio.MyriadDatabaseCore6.Sets
Imports GaldeLio.MyriadDatabaseCore6.UserDirectory
Imports GaldeLio.MyriadMediaEngineCore6.Music
Imports GaldeLio.MyriadMediaEngineCore6.Utility
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.FavouritesSet
Imports GaldeLio.MyriadPlayoutCore6.QnxtAudioEngine
Imports GaldeLio.MyriadPlayoutCore6.Sessions
Imports GaldeLio.MyriadPlayoutCore6.SetListItems
Imports Microsoft.AspNet.SignalR.Client

Namespace Connections.SignalR
Partial Public Class PlayoutManager
    Inherits GaldeLio.MyriadMediaEngineCore6.Connections.SignalR.EngineManagerBase(Of IPlayoutManagerCallback)
    Implements IPlayoutManager

    ''' <summary>
    ''' An empty list passes the Nothing check below. In that case _next is Nothing and no queued
    ''' items are sent.
    ''' </summary>
    Public Async Function SetCurrentAndNextLogItems(currentItems As List(Of LogItem), awaitCompletion As Boolean) As Task(Of BooleanResult) Implements IPlayoutManager.SetCurrentAndNextLogItems
        If currentItems Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.NoInformationReceivedText)
        If Not IsAuthenticated() Then Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)

        Dim _db = My.Application?.MyriadDatabase
        If _db Is Nothing Then Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)

        Dim _station = GetSelectedStation()
        If _station Is Nothing Then Return New BooleanResult(False, DatabaseResources.StationNotOpenText)
        With _station

            ' Update currently playing & cued items in Qnxt Audio Engine
            Dim _next = currentItems.FirstOrDefault()
            ' The first item is the one playing and the rest are queued. For example, items A, B
            ' and C give _next = A and _queues = [B, C]. A single item gives _queues = Nothing.
            Dim _queues = If(currentItems.Count > 1, currentItems.Skip(1).ToList(), Nothing) ' Copy to new collection to clear any references
            MyriadConnectionBase.SetCurrentLogItems(.MyriadDatabase, .StationInfo.StationId, _next, _queues)

            ' Send out current and next log items over webservice
            Dim _tasks As New List(Of Task)
            ' Every external connection is asked to send, with no connection check. A Nothing task
            ' means that connection sent nothing, and it is skipped so that Task.WhenAll never
            ' receives a null entry.
            For Each _connection In .ExternalConnections
                Dim _task = _connection.SendCurrentAndNextLogItemsAsync
                If _task IsNot Nothing Then _tasks.Add(_task)
            Next
            ' Unlike the external connections, the split manager is only used when it reports
            ' IsConnected.
            If .SplitManager IsNot Nothing AndAlso DirectCast(.SplitManager, IMyriadConnection).IsConnected Then
                Dim _task = DirectCast(.SplitManager, IMyriadConnection).SendCurrentAndNextLogItemsAsync
                If _task IsNot Nothing Then _tasks.Add(_task)
            End If

            ' When awaitCompletion is False, the method returns at once and the sends continue in
            ' the background. When it is True, any send that faults makes Task.WhenAll throw out
            ' of this method instead of returning a result.
            If awaitCompletion Then
                Await Task.WhenAll(_tasks)
            Else
                Await Task.CompletedTask
            End If

        End With

        ' Success is reported once the sends are started or finished. It does not depend on
        ' whether any connection actually sent anything.
        Return New BooleanResult(True)
    End Function

    ''' <summary>
    ''' The info is stored per station id before the engine refresh and the split manager send run,
    ''' with the reason ShowInformationChanged.
    ''' </summary>
    Public Async Function SetCurrentShowInformation(info As ShowInformation) As Task(Of BooleanResult) Implements IPlayoutManager.SetCurrentShowInformation
        If info Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.NoInformationReceivedText)
        If Not IsAuthenticated() Then Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)

        Dim _db = My.Application?.MyriadDatabase
        If _db Is Nothing Then Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)

        Dim _station = GetSelectedStation()
        If _station Is Nothing Then Return New BooleanResult(False, DatabaseResources.StationNotOpenText)
        With _station
            ' Store show information for later use
            MyriadConnectionBase.SetShowInformation(.StationInfo.StationId, info)

            ' Update Engine Plus information
            .Qae?.UpdateNowPlayingInformationAsync(False, True, UpdateReasonEnum.ShowInformationChanged)

            ' Send current show information to external interfaces
            If .SplitManager IsNot Nothing Then
                ' The split manager is used here without the IsConnected check, and its returned
                ' task is not awaited. The method returns success without waiting for delivery.
                DirectCast(.SplitManager, IMyriadConnection).SendCurrentShowInfoAsync()
                Await Task.CompletedTask
            End If
        End With

        Return New BooleanResult(True)
    End Function

    ''' <summary>
    ''' Only reference is required to be non-blank. The message may be empty or Nothing and is
    ''' passed on unchanged.
    ''' </summary>
    Public Async Function SendSocialMessage(reference As String, message As String, source As SendSocialMessageSourceEnum) As Task(Of BooleanResult) Implements IPlayoutManager.SendSocialMessage
        If String.IsNullOrWhiteSpace(reference) Then Return New BooleanResult(False, PlayoutStringResources.NoInformationReceivedText)
        If Not IsAuthenticated() Then Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)

        Dim _db = My.Application?.MyriadDatabase
        If _db Is Nothing Then Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)

        Dim _station = GetSelectedStation()
        If _station Is Nothing Then Return New BooleanResult(False, DatabaseResources.StationNotOpenText)

        With _station
            ' Send message to local client for inclusion in on-air log
            .Qae?.SendSocialMessage(reference, message)

            If .SplitManager IsNot Nothing Then
                ' As with the show info send, the task is not awaited, so delivery to the split
                ' manager is not reflected in the result.
                DirectCast(.SplitManager, IMyriadConnection).SendSocialMessageAsync(reference, message, source)
                Await Task.CompletedTask
            End If
        End With

        Return New BooleanResult(True)
    End Function


End Class
End Namespace
