Imports GaldeLio.Common6

''' <summary>
''' Hub members that the log, schedule and research pieces use but that no piece declares: the
''' debug writers and calls they trace through (all write to the shared debug module), and the names
''' of the log-reading routines their trace lines carry.
''' </summary>
Partial Public Class ConnectionSr

    ''' <summary>The routines whose entry and exit the log-reading pieces trace by name.</summary>
    Public Enum DebugProcs
        GaldeLio_MyriadRemote6_Serverd_ConnectionSr_ReadLogHourStartItemFromDate
        GaldeLio_MyriadRemote6_Serverd_ConnectionSr_ReadLogItemSequence
        GaldeLio_MyriadRemote6_Serverd_ConnectionSr_ReadLogFirstSequence
        GaldeLio_MyriadRemote6_Serverd_ConnectionSr_ReadLogPreviousItemSequenceByItemType
        GaldeLio_MyriadRemote6_Serverd_ConnectionSr_ReadLogNextItemSequenceFromSequence
        GaldeLio_MyriadRemote6_Serverd_ConnectionSr_ReadLogNextItemSequenceFromReference
        GaldeLio_MyriadRemote6_Serverd_ConnectionSr_ReadLogNextItemSequenceByItemType
        GaldeLio_MyriadRemote6_Serverd_ConnectionSr_ReadLogLastSequence
        GaldeLio_MyriadRemote6_Serverd_ConnectionSr_ReadLogItemSequenceByOffsetFromOffset
        GaldeLio_MyriadRemote6_Serverd_ConnectionSr_ReadLogItemSequenceByOffsetFromIndex
        GaldeLio_MyriadRemote6_Serverd_ConnectionSr_ReadLogFirstItemSequenceAfterTime
    End Enum

    ''' <summary>A debug writer the pieces hold under several names; each line goes to the shared debug module.</summary>
    Private NotInheritable Class DebugLogWriter

        Public Sub EnterMethod(Optional message As String = "")
            ___BRDebug.Append("> " & message)
        End Sub

        Public Sub ExitMethod(Optional message As String = "")
            ___BRDebug.Append("< " & message)
        End Sub

        ''' <summary>Writes the entry now and the exit when the scope is disposed.</summary>
        Public Function EnterBR(sender As Object, Optional message As String = "") As IDisposable
            Return New DebugMethod(sender, message)
        End Function

        Public Sub Append(message As String)
            ___BRDebug.Append(message)
        End Sub

        ''' <summary>Writes the error; hands back False, so a result built from it is a failed one carrying the exception.</summary>
        Public Function ReportError(sender As Object, customMessage As String, exceptionObject As Exception) As Boolean
            ___BRDebug.Append($"{customMessage}: {exceptionObject?.Message}")
            Return False
        End Function

        Public Function ReportError(customMessage As String, exceptionObject As Exception) As Boolean
            Return ReportError(Nothing, customMessage, exceptionObject)
        End Function

    End Class

    ''' <summary>The hub's debug logger, with the argument line the schedule pieces write.</summary>
    Private NotInheritable Class HubDebugLogger
        Inherits DebugLogger

        Public Sub Debug(message As String)
            ___BRDebug.Append(message)
        End Sub

    End Class

    Private Shared ReadOnly _DebugWriter As New DebugLogWriter

    Private ReadOnly Property _BRDebug As DebugLogWriter
        Get
            Return _DebugWriter
        End Get
    End Property

    Private Sub __DebugMethod(Optional message As String = "")
        _DebugWriter.EnterMethod(message)
    End Sub

    Private Sub __DebugMethodI(message As String)
        _DebugWriter.EnterMethod(message)
    End Sub

    Private Sub __Append(message As String)
        _DebugWriter.Append(message)
    End Sub

    Private Sub __ReportError(message As String, ex As Exception)
        _DebugWriter.ReportError(message, ex)
    End Sub

#Region "Progress of the caller's long-running calls, passed on to its client"

    Private Sub ProgressTrackerCurrentActionCaptionChanged(sender As Object, caption As String)
        Clients.Caller.OnProgressDisplayOnCurrentActionCaptionChanged(sender, caption)
    End Sub

    Private Sub ProgressTrackerActionAdded(sender As Object, action As ProgressItem)
        Clients.Caller.OnProgressActionAdded(sender, action)
    End Sub

    Private Sub ProgressTrackerPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        Clients.Caller.OnProgressActionItemPropertyChanged(sender, e)
    End Sub

    Private Sub CurrentActionCaptionChanged(sender As Object, caption As String)
        ProgressTrackerCurrentActionCaptionChanged(sender, caption)
    End Sub

    Private Sub UpdateCurrentActionCaption(sender As Object, action As ProgressItem)
        ProgressTrackerActionAdded(sender, action)
    End Sub

    Private Sub ProgressTracker_ProgressActionItemPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        ProgressTrackerPropertyChanged(sender, e)
    End Sub

#End Region

End Class
