' Sends play-out information to a DABify service over a WebSocket as JSON messages. When the
' station's current item changes it sends an item-started message, and it sends the next upcoming
' advert break whenever that break's details change. StartupOutput starts a background loop that
' owns the socket and reconnects after each failure or closure until the connection token is
' cancelled. DoUpdateOutputWorkAsync runs from the base class and sends through SendMessageAsync
' on whichever socket is open at that moment. Two semaphores allow one connection loop and one
' send at a time, and traffic is appended to a daily log when the station has a logging path.
Imports System.Net.WebSockets
Imports System.Text
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadDatabaseCore6.OCP.Outputs
Imports GaldeLio.MyriadDatabaseCore6.Outputs
Imports GaldeLio.MyriadOCP6d.Formats


Imports System.Threading
Imports Newtonsoft.Json

Namespace Outputs

Public Class DABifyOutput
    Inherits OcpOutputBase

    ''' <summary>
    ''' Replaced on each pass of the reconnect loop and set to Nothing by ShutdownOutput, so readers
    ''' must cope with it being Nothing or not yet open.
    ''' </summary>
    Private _ClientSocket As ClientWebSocket
    Private _LastSentString As String
    ''' <summary>
    ''' Held for the whole life of RunClientWithReconnectAsync, so a second startup waits until the
    ''' earlier loop has released the socket field.
    ''' </summary>
    Private ReadOnly _ClientRunningSemaphore As New SemaphoreSlim(1)
    Private _ConnectionCts As New CancellationTokenSource
    ''' <summary>
    ''' Holds the reference time of the advert break that is currently playing, or Nothing when the
    ''' current item is not an advert; the future-break query uses it to leave out the rest of the
    ''' running break.
    ''' </summary>
    Private _CurrentAdvertBreakReferenceUtc As Date?
    ''' <summary>
    ''' Starts at 0 and stores the last announced item key (Reference, or MediaId when Reference is
    ''' 0), so each item is announced once.
    ''' </summary>
    Private _LastItemStartedReference As Integer
    ''' <summary>
    ''' Holds the JSON of the last future-break message that was sent; an identical message is not
    ''' sent again.
    ''' </summary>
    Private _LastFutureBreakString As String
    ''' <summary>
    ''' Serialises SendAsync calls because a ClientWebSocket allows only one send in flight at a
    ''' time.
    ''' </summary>
    Private ReadOnly _SendInProgressSemaphore As SemaphoreSlim = New SemaphoreSlim(1)

    Public Sub New()
        Me.Settings = New DABifyOutputSettings With
            {
                .OutputTypeReference = "DABify",
                .Name = "DABify"
                }
    End Sub

    Public Overrides Sub ShutdownOutput()
        ' Cancelling first ends the reconnect loop and any pending receive before the socket is
        ' closed.
        _ConnectionCts?.Cancel()
        ' The socket is captured locally so that nulling the field below does not affect the
        ' background close.
        Dim tempSocket = _ClientSocket
        Try
            If tempSocket IsNot Nothing Then
                ' The close handshake runs in the background and is not awaited, so shutdown does
                ' not wait on a slow or unreachable server.
                Task.Run(
                    Async Function()
                        Try
                            ' A socket in state None never started connecting and has no close
                            ' handshake to perform, but it is still disposed.
                            If tempSocket.State <> WebSocketState.None Then
                                Await tempSocket?.CloseAsync(WebSocketCloseStatus.NormalClosure,
                                                     Localisation.My.Resources.GeneralResources.ClientClosingText, Nothing)
                            End If
                        Finally
                            tempSocket.Dispose()
                        End Try
                    End Function)
            End If

            _ClientSocket = Nothing
        Catch ex As Exception
        End Try
        MyBase.ShutdownOutput()
    End Sub


    Public Overrides ReadOnly Property OutputType As OutputTypeEnum
        Get
            Return OutputTypeEnum.DABify
        End Get
    End Property

    Public Shadows Property Settings As DABifyOutputSettings
        Get
            Return MyBase.Settings
        End Get
        Set(value As DABifyOutputSettings)
            MyBase.Settings = value
            Me.NotifyPropertyChanged(NameOf(Settings))
            Me.NotifyPropertyChanged(NameOf(DestinationText))
            Me.LastUpdateUtc = Date.MinValue ' Trigger an output refresh.
        End Set
    End Property

    Private Sub AddMessageToCommsLog(message As String)
        ' An empty logging path turns comms logging off entirely.
        If String.IsNullOrWhiteSpace(Station.Settings.LoggingPath) Then
            Return
        End If
        Dim baseFolder = Station.Settings.LoggingPath
        Dim folderName = "DABify-" & Me.Settings.NetworkAddress
        ' Characters that are invalid in file names are replaced with '_' so the address can form
        ' a folder name; on Windows, for example, ':' and '/' in the address both become '_'.
        For Each invalidChar In System.IO.Path.GetInvalidFileNameChars()
            folderName = folderName.Replace(invalidChar, "_"c)
        Next
        Dim commsFolder = System.IO.Path.Combine(baseFolder, folderName)

        Try

            If Not IO.Directory.Exists(commsFolder) Then IO.Directory.CreateDirectory(commsFolder)
            ' One log file per local calendar day, named yyyy-MM-dd.log inside the per-address
            ' folder.
            Dim fileName = System.IO.Path.Combine(commsFolder, Now.ToString("yyyy-MM-dd") & ".log")
            Dim [when] = System.DateTime.Now.ToLongTimeString()
            Dim entry = [when] & ":" & message & Environment.NewLine
            System.IO.File.AppendAllText(fileName, entry)
        Catch ex As Exception

        End Try

    End Sub


#Region "Serialisation"

    Public Overrides Sub LoadFromXElement(el As XElement)
        MyBase.LoadFromXElement(el)
        Dim config As DABifyOutputSettings = Me.Settings
        ' Missing elements fall back to empty strings; an empty address then makes the Uri
        ' constructor throw in the reconnect loop, which reports it as a failed connection.
        config.StationId = ReadSettingFromXml(el, "stationId", "")
        config.NetworkAddress = ReadSettingFromXml(el, "networkAddress", "")
    End Sub

    Public Overrides Function ToXElement() As XElement
        Dim el As XElement = MyBase.ToXElement()
        ' Both settings are written as CDATA child elements whose names match the ones
        ' LoadFromXElement reads.
        el.Add(ToXElementCData(Me.Settings.StationId, "stationId"))
        el.Add(ToXElementCData(Me.Settings.NetworkAddress, "networkAddress"))
        Return el
    End Function

#End Region

    Protected Overrides Async Function DoUpdateOutputWorkAsync(updateMode As ForceUpdateModeEnum, ct As CancellationToken) As Task
        ___BRDebug.EnterMethod2(DebugMode.OCP, $"({Me.DestinationText}) updateMode:{updateMode}", "DoUpdateOutputWorkAsync",
                                "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadOCPShared6\Outputs\DAB\DABify.vb", 201)
        Dim currentItem = Me.Station?.CurrentItem
        If currentItem IsNot Nothing Then ' There is a new start to announce.
            ' The item key falls back to MediaId when Reference is 0; for example, Reference 0
            ' with MediaId 4512 gives the key 4512.
            Dim lastStartReference As Integer = currentItem.Reference
            If lastStartReference = 0 Then lastStartReference = currentItem.MediaId
            If Me._LastItemStartedReference <> lastStartReference Then ' It's new!
                ' The key is recorded before sending, so an item is not announced again on later
                ' passes even if SendMessageAsync dropped it because there was no open connection.
                Me._LastItemStartedReference = lastStartReference
                ' Only advert items set the break marker, so a non-advert item clears it and the
                ' next future break may start from any upcoming advert.
                If currentItem.ItemType = MyriadCore6.MyriadItemTypes.Advert Then
                    Me._CurrentAdvertBreakReferenceUtc = currentItem.ReferenceDateTimeUtc
                Else
                    Me._CurrentAdvertBreakReferenceUtc = Nothing
                End If
                Await Me.SendMessageAsync(
                    New DABIfyItemStartedMessage With
                    {
                        .StationId = Me.Settings.StationId,
                        .ItemReference = lastStartReference,
                        .ItemType = currentItem.ItemType,
                        .ItemTitle = currentItem.ItemTitle,
                        .Artists = currentItem.ArtistNames,
                        .ItemDuration = currentItem.EffectiveMainLength.TotalSeconds,
                        .StartedAtUtc = currentItem.GetBaseEstimatedStartDateTimeUtc
                })
                Me.LastUpdateText = currentItem.ToString() ' Shows on UI
            End If
        End If

        Dim futureItems As List(Of OcpLogItem) = Me.Station?.GetNextItems
        If futureItems IsNot Nothing Then
            Dim futureAdvertItems As List(Of OcpLogItem)
            ' While an advert plays, only adverts whose reference time is later than the current
            ' break's are kept, which excludes the remaining items of the running break.
            If Me._CurrentAdvertBreakReferenceUtc.HasValue Then
                futureAdvertItems = futureItems.
                    Where(
                        Function(item As OcpLogItem) As Boolean
                            Return item.ItemType = MyriadCore6.MyriadItemTypes.Advert AndAlso
                                   item.ReferenceDateTimeUtc > Me._CurrentAdvertBreakReferenceUtc.Value
                        End Function).
                    ToList
            Else
                futureAdvertItems = futureItems.
                    Where(
                        Function(item As OcpLogItem) As Boolean
                            Return item.ItemType = MyriadCore6.MyriadItemTypes.Advert
                        End Function).
                    ToList
            End If

            If HasItems(futureAdvertItems) Then
                Dim message = New DABifyFutureBreakInfoMessage With
                {
                    .StationId = Settings.StationId
                }
                message.Breaks = New List(Of DABifyFutureBreakInfoMessage.BreakInfo)
                Dim thisBreakInfo As DABifyFutureBreakInfoMessage.BreakInfo = Nothing
                Dim thisBreakReferenceDateTime As Date?
                ' Consecutive adverts that share a ReferenceDateTime form one break. For example,
                ' with A and B at 10:00 and C at 10:30, A opens the break, B joins it, and at C
                ' the first break is added and the loop stops, so only one break is ever sent.
                For index = 0 To futureAdvertItems.Count - 1
                    Dim thisFutureItem = futureAdvertItems(index)
                    Dim thisReferenceDateTime = thisFutureItem.ReferenceDateTime
                    ' Grouping compares the local ReferenceDateTime, while the marker set above
                    ' uses ReferenceDateTimeUtc.
                    If Not thisBreakReferenceDateTime.HasValue OrElse
                       CDate(thisReferenceDateTime) <> thisBreakReferenceDateTime.Value Then
                        ' New break.
                        If thisBreakInfo IsNot Nothing Then
                            message.Breaks.Add(thisBreakInfo)
                            Exit For ' Stop at the first full break. PAB72-173 
                        End If
                        ' New break.
                        thisBreakInfo = New DABifyFutureBreakInfoMessage.BreakInfo With
                        {
                            .EstimatedStartUtc = thisFutureItem.GetBaseEstimatedStartDateTimeUtc,
                            .Items = New List(Of DABifyFutureBreakInfoMessage.BreakItemInfo)
                        }
                        thisBreakReferenceDateTime = CDate(thisReferenceDateTime)
                    End If
                    thisBreakInfo.Items.Add(
                        New DABifyFutureBreakInfoMessage.BreakItemInfo With
                        {
                            .ItemReference = thisFutureItem.Reference,
                            .ItemTitle = thisFutureItem.ItemTitle,
                            .EstimatedStartUtc = thisFutureItem.GetBaseEstimatedStartDateTimeUtc,
                            .ItemDuration = thisFutureItem.EffectiveMainLength.TotalSeconds
                        })

                Next
                ' When every remaining advert belongs to one break, the loop ends without reaching
                ' a new break, so that break is added here.
                If message.Breaks.Count = 0 AndAlso thisBreakInfo IsNot Nothing Then
                    message.Breaks.Add(thisBreakInfo)
                End If
                Dim serialised = JsonConvert.SerializeObject(message)
                ' The comparison uses the whole JSON, including estimated start times, so a change
                ' in any estimate triggers a resend.
                If Me._LastFutureBreakString IsNot Nothing AndAlso serialised = Me._LastFutureBreakString Then
                    ' We've already sent this data. Don't resend.
                Else
                    Me._LastFutureBreakString = serialised
                    ___BRDebug.Append($"FutureBreakInfo '{serialised}'", DebugMode.OCP, DebugIndent.None)
                    Await Me.SendMessageAsync(message)
                End If

            End If
        End If
        ___BRDebug.ExitMethod2(DebugMode.OCP, $"({Me.DestinationText})", "DoUpdateOutputWorkAsync",
                               "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadOCPShared6\Outputs\DAB\DABify.vb", 303)
    End Function

    Public Async Function SendMessageAsync(msg As DABIfyMessageBase) As Task
        ___BRDebug.EnterMethod2(DebugMode.OCP, $"({Me.DestinationText})", "SendMessageAsync",
                                "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadOCPShared6\Outputs\DAB\DABify.vb", 311)
        ' Each early exit drops the message silently; nothing is queued to be sent after a
        ' reconnect.
        If msg Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.OCP, $"({Me.DestinationText}) Exit: No message to send", "SendMessageAsync",
                                   "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadOCPShared6\Outputs\DAB\DABify.vb", 314)
            Exit Function
        End If
        If Me._ClientSocket Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.OCP, $"({Me.DestinationText}) Exit: Not connected", "SendMessageAsync",
                                   "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadOCPShared6\Outputs\DAB\DABify.vb", 319)
            Exit Function
        End If
        If Me._ClientSocket.State <> WebSocketState.Open Then
            ___BRDebug.ExitMethod2(DebugMode.OCP, $"({Me.DestinationText}) Exit: connection state is {Me._ClientSocket.State}", "SendMessageAsync",
                                   "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadOCPShared6\Outputs\DAB\DABify.vb", 324)
            Exit Function
        End If
        Dim serialisedString = JsonConvert.SerializeObject(msg)

        Dim toSendBytes = Encoding.UTF8.GetBytes(serialisedString)


        ' Serialising and encoding happen before the lock is taken so the lock covers only the log
        ' write and the socket send.
        Await Me._SendInProgressSemaphore.WaitAsync

        Try


            ' The message is logged before the send, so the log can contain messages whose send
            ' later failed.
            Me.AddMessageToCommsLog(serialisedString)
            Await Me._ClientSocket.SendAsync(New ArraySegment(Of Byte)(toSendBytes),
                                             WebSocketMessageType.Text, True, Me.CancellationToken.Token)
            ___BRDebug.Append("Completed.", DebugMode.OCP, DebugIndent.None)
        Catch ex As Exception
            ___BRDebug.Append($"({Me.DestinationText}) Exception during SendMessageAsync '{ex.ToString}' ", DebugMode.OCP, DebugIndent.None)
            Return
        Finally
            Me._SendInProgressSemaphore.Release()
            ___BRDebug.ExitMethod2(DebugMode.OCP, $"({Me.DestinationText})", "SendMessageAsync",
                                   "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadOCPShared6\Outputs\DAB\DABify.vb", 349)
        End Try
    End Function

    Private Async Function RunClientWithReconnectAsync(ct As CancellationToken) As Task(Of Boolean)


        ' Waiting lets a restart begin once the previous loop has ended. A call whose token is
        ' cancelled while waiting returns True without starting another reconnect loop. Only one
        ' loop may own the socket field at a time.
        Try
            Await Me._ClientRunningSemaphore.WaitAsync(ct)
        Catch ex As OperationCanceledException
            ' Cancelled before the loop could start.
            Return True
        End Try


        ' Yielding lets the Task.Run caller carry on before the loop starts its work.
        Await Task.Yield()

        Dim firstRun As Boolean = True

        Try


            ' The loop reconnects after both errors and a normal close by the server, and stops
            ' only when the connection token is cancelled.
            Do Until ct.IsCancellationRequested

                Me.UpdateStatus = New OutputStatus(0, Localisation.My.Resources.GeneralResources.ConnectingText,
                                                   Localisation.My.Resources.GeneralResources.ConnectingToText &
                                                   Me.Settings.NetworkAddress)
                Me.Status = UpdateStatusEnum.Connecting

                ' Each attempt needs a new ClientWebSocket because an instance cannot reconnect
                ' after it has been used.
                Me._ClientSocket?.Dispose()
                Me._ClientSocket = New ClientWebSocket()

                Try
                    ' Only the first attempt connects immediately; each later attempt waits 750 ms
                    ' first.
                    If firstRun Then
                        firstRun = False
                    Else
                        ' Not success. Don't hammer the server.
                        Await Task.Delay(750)
                    End If

                    Await Me._ClientSocket.ConnectAsync(New Uri(Me.Settings.NetworkAddress), ct)

                    Me.UpdateStatus = New OutputStatus(0, Localisation.My.Resources.GeneralResources.ConnectedText,
                                                       Localisation.My.Resources.GeneralResources.ConnectedText)
                    Me.Status = UpdateStatusEnum.Connected

                    ' Returns when the socket leaves the Open state, a close frame arrives, or the
                    ' token is cancelled; the outer loop then tries again.
                    Await Me.RunMessageHandlerAsync(ct)


                Catch ex As Exception
                    ' Connection Error
                    Dim reportText = ___BRDebug.ReportError(MyriadDatabaseCore6.My.Resources.OCPResources.CommunicatingWithTheDABifyServiceErrorText,
                                                 ex, True, False)
                    Me.UpdateStatus = New OutputStatus(ex.HResult, Localisation.My.Resources.GeneralResources.FailedToConnectText,
                                                       reportText)
                    Me.Status = UpdateStatusEnum.Failed
                End Try
            Loop
            Return True
        Catch ex As Exception
            ' Reached only if code outside the inner Try throws; the loop then ends and the
            ' semaphore is still released.
            Return False
        Finally
            Me._ClientRunningSemaphore.Release()

        End Try


    End Function

    Private Async Function RunMessageHandlerAsync(ct As CancellationToken) As Task
        ' Receive loop
        Await Task.Yield
        ' A 1024-byte buffer; a longer incoming message arrives over several receives, and each
        ' part is logged as its own entry.
        Dim receiveBuffer As Byte() = New Byte(1023) {}


        While Me._ClientSocket.State = WebSocketState.Open
            Try
                Dim result = Await Me._ClientSocket.ReceiveAsync(New ArraySegment(Of Byte)(receiveBuffer), ct)

                ' The server's close request is answered with a normal close, and the method then
                ' returns to the reconnect loop.
                If result.MessageType = WebSocketMessageType.Close Then
                    Await Me._ClientSocket.CloseAsync(WebSocketCloseStatus.NormalClosure,
                                                      Localisation.My.Resources.GeneralResources.ClientClosingText, ct)
                    Exit While
                End If


                Try
                    ' Received text is only logged; nothing else in this class acts on it.
                    Dim receivedText = Encoding.UTF8.GetString(receiveBuffer, 0, result.Count)

                    Me.AddMessageToCommsLog(receivedText)

                Catch ex As Exception
                    Dim errorMessage = ___BRDebug.ReportError(MyriadDatabaseCore6.My.Resources.OCPResources.ProcessingMessageFromDABifyErrorText, ex,
                                                   True, False)
                    Me.AddMessageToCommsLog(errorMessage)
                End Try

            Catch Ocex As OperationCanceledException
                ' Cancellation means a shutdown, so the loop exits quietly instead of reporting an
                ' error.
                Exit While
            Catch ex As Exception
                ' Other receive errors go up to RunClientWithReconnectAsync, which reports them
                ' and reconnects.
                Throw
            End Try
        End While

    End Function


    Public Overrides Sub StartupOutput()
        ' A new token source is created for each startup because ShutdownOutput cancels the
        ' previous one.
        Me._ConnectionCts = New CancellationTokenSource()
        ' The reconnect loop is started in the background and not awaited, so startup returns at
        ' once and connection progress shows only through Status and UpdateStatus.
        Task.Run(
            Async Function()
                Return Await Me.RunClientWithReconnectAsync(Me._ConnectionCts.Token)
            End Function)
        MyBase.StartupOutput()
    End Sub

End Class

End Namespace
