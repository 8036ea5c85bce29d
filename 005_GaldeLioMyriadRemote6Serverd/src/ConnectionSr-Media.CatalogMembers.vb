Imports GaldeLio.Common6

''' <summary>
''' The hub's debug line under the name the media catalog piece
''' (ConnectionSr-Media.FutureMovesReportAndExternalReferences) writes it, _Debug("..."); it goes to the
''' shared debug module.
''' </summary>
Partial Public Class ConnectionSr

    Private Sub _Debug(message As String)
        ___BRDebug.Append(message)
    End Sub

End Class
