' Forwards events from a running task to the SignalR clients in the group named "U:" plus the task
' creator's upper-cased login name. Everything goes through the strongly typed hub context in
' HubContext, and nothing is sent while it is unset. A status change sends the new status and
' result, then asks the client to show or release its progress display. Caption changes, added
' items and item property changes are relayed as they occur. Progress updates are thinned per item
' against the last value sent, and every send is wrapped so a hub failure never reaches the task.
Option Strict On
Option Explicit On
Option Infer Off

Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks
Imports System.ComponentModel
Imports Microsoft.AspNet.SignalR
Imports System.Runtime.Serialization
Imports Newtonsoft.Json
Imports GaldeLio.Common6
Imports GaldeLio.MyriadRemote6.Core

Public Class MyriadTaskCallbackSR
    Inherits MyriadTaskCallbackBase
    Implements IDisposable

    'The progress window is designed to update about once per second. No need to send more than that
    Private ReadOnly _LastProgressValues As New Dictionary(Of Integer, Double)
    Private disposedValue As Boolean

    Public Overrides Sub HandleStatusChange(sender As MyriadTaskBase, status As MyriadTaskBase.TaskStatusEnum)
        If sender Is Nothing Then Exit Sub
        If sender.Progress Is Nothing Then Exit Sub 'Can't handle this. So get out
        If Me.HubContext Is Nothing Then Exit Sub

        Dim groupName As String = "U:" & sender?.CreatorLoginName?.ToUpper

        'Tell the client
        Try
            'Send a message to the "owner" that the status has changed
            Me.HubContext.Clients?.Group(groupName).TaskStatusChanged(sender.TaskGuid, Me.CallbackId, status, sender.TaskResult)

        Catch ex As Exception
        End Try

        Try
            'Send a message to the "owner" that the count of progress items has changed
            Select Case status
                ' Running opens a client progress display for the task's Progress object, and
                ' every other listed status closes it, so the display lives only while the task
                ' runs.
                Case MyriadTaskBase.TaskStatusEnum.Running
                    Me.HubContext?.Clients?.Group(groupName).ProgressRequestDisplay(Me.CallbackId, sender.Progress)
                Case MyriadTaskBase.TaskStatusEnum.Pending, MyriadTaskBase.TaskStatusEnum.Suspended, MyriadTaskBase.TaskStatusEnum.Cancelled, MyriadTaskBase.TaskStatusEnum.Failed, MyriadTaskBase.TaskStatusEnum.Completed
                    Me.HubContext?.Clients?.Group(groupName).ProgressReleaseDisplay(Me.CallbackId)
            End Select
        Catch ex As Exception
        End Try

    End Sub

    Public Overrides Sub HandleCurrentActionCaptionChangedEvent(sender As MyriadTaskBase, progressClass As ProgressClass, s As String)
        With sender
            Dim groupName As String = "U:" & .CreatorLoginName?.ToUpper
            If Not String.IsNullOrWhiteSpace(groupName) Then
                'Send directly to the current user
                Try
                    Me.HubContext?.Clients?.Group(groupName).ProgressCurrentActionCaptionChanged(Me.CallbackId, s)
                Catch ex As Exception
                End Try
            End If
        End With
    End Sub

    Public Overrides Sub HandleActionAdded(sender As MyriadTaskBase, progressClass As ProgressClass, action As ProgressItem)

        With sender
            Dim groupName As String = "U:" & .CreatorLoginName?.ToUpper
            If Not String.IsNullOrWhiteSpace(groupName) Then
                'Send directly to the current user
                Try
                    Me.HubContext?.Clients?.Group(groupName).ProgressAddActionItem(Me.CallbackId, action)
                Catch ex As Exception
                End Try
            End If
        End With
    End Sub

    Public Overrides Sub HandleProgressActionItemPropertyChanged(sender As MyriadTaskBase, progressClass As Object, action As ProgressItem, e As PropertyChangedEventArgs)

        With sender
            Dim groupName As String = "U:" & .CreatorLoginName?.ToUpper
            If Not String.IsNullOrWhiteSpace(groupName) Then
                'Send directly to the current user
                Try
                    Select Case e.PropertyName
                        Case "Progress"
                            ' Rounds to a whole percent with the default banker's rounding, so
                            ' 12.5 becomes 12 and 13.5 becomes 14; only this rounded value is
                            ' compared, stored and sent.
                            Dim newvalue As Double = Math.Round(action.Progress, 0)
                            Dim changed As Boolean
                            If newvalue.Equals(0.0R) OrElse newvalue.Equals(100.0R) Then
                                'Always send 0 and 100
                                changed = True
                            Else
                                Dim lastValue As Double
                                ' An item with no stored value always sends, for example a first
                                ' report of 37.6 goes out as 38; otherwise IsNumberNear with a
                                ' margin of 5 against the last sent value decides.
                                If Me._LastProgressValues.TryGetValue(action.GetHashCode, lastValue) Then
                                    changed = Not IsNumberNear(lastValue, newvalue, 5)
                                Else
                                    changed = True
                                End If
                            End If
                            If changed Then
                                ' The stored value updates only when something is sent, so small
                                ' steps add up against the last sent value rather than the
                                ' previous report.
                                Me._LastProgressValues(action.GetHashCode) = newvalue
                                Me.HubContext?.Clients?.Group(groupName).ProgressActionItemProgress(Me.CallbackId, action.SequenceIndex, newvalue)
                            End If
                        Case Else
                            ' Any other property change forwards the whole item with the event
                            ' args, without throttling.
                            Me.HubContext?.Clients?.Group(groupName).ProgressActionItemEvent(Me.CallbackId, action, e)
                    End Select
                Catch ex As Exception
                End Try
            End If
        End With
    End Sub

    ''' <summary>
    ''' Left out of JSON and data-contract serialization of the callback.
    ''' </summary>
    <JsonIgnore> <IgnoreDataMember>
    Public Property HubContext As IHubContext(Of ICallbackSr)

    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes every Dispose call after the first do nothing.
        If Not disposedValue Then
            If disposing Then
                _LastProgressValues.Clear()
            End If

            disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in 'Dispose(disposing As Boolean)' method
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
