' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (not served by any registry): the
' playout manager contract (IPlayoutManager) as part 005's hub implements it -- the members its
' compiled pieces implement, with their signatures -- and the current-time answer it carries. Part
' 001's hub PlayoutManager implements the same contract. Declarations and plain data.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Schedule
Imports Newtonsoft.Json.Linq

Namespace GaldeLio.MyriadPlayoutCore6.Connections.SignalR

    Partial Public Interface IPlayoutManager
        Function QaeStartSmartTransfer(destinationLocationId As Integer) As Task(Of BooleanResult)
        Function QaeCompleteSmartTransfer() As Task(Of BooleanResult)
        Function QaeCancelSmartTransfer() As Task(Of BooleanResult)
        Function ReadNearestItemSequenceBaseByOffsetAsync(stationId As Integer, sequenceBase As LogItemSequence, maxOffset As Integer, maxHours As Integer) As Task(Of IntegerResult)
        Function GetCurrentTime() As Task(Of IPlayoutManager.CurrentTimeResult)
        Function WriteClockWithFlags(jClock As JObject, flags As Storage.WriteFlags) As Task(Of IntegerResult)
    End Interface

    Partial Public Interface IPlayoutManager

        ''' <summary>The playout program's time now and when it was asked.</summary>
        Class CurrentTimeResult
            Inherits ResultBase

            Public Property CurrentTimeUtc As Date?
            Public Property CurrentTimeLocal As Date?

            ''' <summary>A good answer (its times set by the caller).</summary>
            Public Sub New()
                Success = True
            End Sub

            Public Sub New(failMessage As String)
                ErrorMessage = If(failMessage, "")
            End Sub

            Public Sub New(ex As Exception)
                SetError(Nothing, ex)
            End Sub
        End Class

    End Interface

End Namespace
