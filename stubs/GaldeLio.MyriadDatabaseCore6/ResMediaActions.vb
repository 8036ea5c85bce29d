' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' media library's action event raised on request and an item's last-updated date, as the remote
' edit server (part 005) uses them. The date is kept as the item's change date, which the media
' library's modified-since lists read.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadMedia

        ''' <summary>Raises ActionEvent with the given action (for actions that happened elsewhere).</summary>
        Public Sub TriggerActionEvent(e As MyriadMediaActionEventArgs)
            RaiseEvent ActionEvent(Me, e)
        End Sub

        ''' <summary>Records when the item was last updated (the date the modified-since lists read).</summary>
        Public Function WriteItemLastUpdatedAsync(mediaId As Integer, lastUpdatedUtc As Date, silentMode As Boolean) As Task(Of BooleanResult)
            _ModifiedUtc(mediaId) = lastUpdatedUtc
            Return Task.FromResult(New BooleanResult(True))
        End Function

    End Class

End Namespace
