' Limits actions to a set number per sliding time window by keeping one expiry timestamp in
' milliseconds for each granted action. Callers await WaitAsync before acting, and IsQueueFull
' checks the window without taking a slot.
Option Strict On
Option Explicit On
Option Infer Off


Public Class RateLimiter
    Private ReadOnly _Queue As New Queue(Of Long)
    Private ReadOnly _QueueLock As New Object
    Private ReadOnly _MaxActionsPerTimeUnit As Integer
    Private ReadOnly _TimeUnitMilliseconds As Integer
    Public Sub New(ByVal maxActionsPerTimeUnit As Integer, ByVal timeUnit As TimeSpan)
        _MaxActionsPerTimeUnit = maxActionsPerTimeUnit
        _TimeUnitMilliseconds = CInt(timeUnit.TotalMilliseconds)
    End Sub
    Public Function WaitAsync() As Task
        Dim delayTime As Integer = 0
        SyncLock _QueueLock
            Dim now As Double = TimeSpan.FromTicks(Date.UtcNow.Ticks).TotalMilliseconds
            ExpireQueueEntries(now)
            If _Queue.Count >= _MaxActionsPerTimeUnit Then
                ' When full, waits until the entry Count minus max places into the queue expires;
                ' with max 2 per 1000 ms, two calls at t=0 store 1000 each, and a call at t=100
                ' waits 900 ms and stores 2000.
                delayTime = CInt(_Queue.Skip(_Queue.Count - _MaxActionsPerTimeUnit).First - now)
                If delayTime < 0 Then delayTime = 0
            End If
            _Queue.Enqueue(CLng(now + delayTime + _TimeUnitMilliseconds))
        End SyncLock
        If delayTime = 0 Then Return Task.CompletedTask
        Return Task.Delay(delayTime)
    End Function
    Private Sub ExpireQueueEntries(currentTimestamp As Double)
        SyncLock _QueueLock
            ' An entry equal to the current time stays until the next millisecond.
            While _Queue.Count > 0 AndAlso _Queue.Peek < currentTimestamp
                _Queue.Dequeue()
            End While
        End SyncLock
    End Sub

    Public Function IsQueueFull() As Boolean
        SyncLock _QueueLock
            Dim now As Double = TimeSpan.FromTicks(Date.UtcNow.Ticks).TotalMilliseconds
            ExpireQueueEntries(now)
            Return _Queue.Count >= _MaxActionsPerTimeUnit
        End SyncLock
    End Function

End Class


Public Class RateLimitException
    Inherits Exception
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
    Public Sub New(ex As Exception)
        MyBase.New(ex.Message, ex)
        AppendException2(ex)
    End Sub

End Class
