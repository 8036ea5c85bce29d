' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' media library's action event raised on request and an item's last-updated date, as the remote
' edit server (part 005) uses them. Dates are kept in memory.
Imports System.Collections.Concurrent
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadMedia

        Private ReadOnly _LastUpdatedUtc As New ConcurrentDictionary(Of Integer, Date)

        ''' <summary>Raises ActionEvent with the given action (for actions that happened elsewhere).</summary>
        Public Sub TriggerActionEvent(e As MyriadMediaActionEventArgs)
            RaiseEvent ActionEvent(Me, e)
        End Sub

        ''' <summary>Records when the item was last updated.</summary>
        Public Function WriteItemLastUpdatedAsync(mediaId As Integer, lastUpdatedUtc As Date, silentMode As Boolean) As Task(Of BooleanResult)
            _LastUpdatedUtc(mediaId) = lastUpdatedUtc
            Return Task.FromResult(New BooleanResult(True))
        End Function

    End Class

End Namespace
