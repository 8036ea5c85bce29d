' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (not served by any registry): the
' automation engine members the playout engine's Web API QAE controller (part 001) calls. No
' transfer reaches another location here, so the transfer status stays Idle.
Namespace GaldeLio.MyriadPlayoutCore6

    Partial Public Class QnxtAudioEngine

        Public Property TransferStatus As TransferStatusEnum = TransferStatusEnum.Idle

        Public Function ChangeModeAsync(startSequence As GaldeLio.MyriadDatabaseCore6.LogItemSequence, newMode As GaldeLio.MyriadDatabaseCore6.DbCoreShared.QaeModeEnum,
                                        reason As GaldeLio.MyriadDatabaseCore6.IQae.ChangeModeReasonEnum,
                                        promptStartAfterCurrent As Boolean, forceTakeOnAirControl As Boolean,
                                        silentMode As Boolean) As Task(Of Boolean)
            Return ChangeModeAsync(New GaldeLio.MyriadDatabaseCore6.IQae.ChangeModeParams With {
                .StartSequence = startSequence, .NewMode = newMode, .Reason = reason,
                .PromptStartAfterCurrent = promptStartAfterCurrent,
                .ForceTakeOnAirControl = forceTakeOnAirControl, .SilentMode = silentMode})
        End Function

    End Class

    Partial Public Class QaeItems

        Public Sub New()
        End Sub

        ''' <summary>A copy of the given queue items (the second argument changes nothing here).</summary>
        Public Sub New(items As IEnumerable(Of QaeBaseItem), flag As Boolean)
            If items IsNot Nothing Then QaeItems.AddRange(items)
        End Sub

    End Class

End Namespace
