Imports System.ComponentModel
Imports GaldeLio.Common6

Namespace Connections.Api
    Partial Public Class MediaController

        ''' <summary>
        ''' Handles an upload stream's write progress (MediaController.9 hands the stream's WriteProgress
        ''' to it): the percentage written goes to the debug log.
        ''' </summary>
        Friend Shared Sub FileTransferProgress_Write(sender As Object, e As ProgressChangedEventArgs)
            ___BRDebug.Append($"Upload progress: {e?.ProgressPercentage}%")
        End Sub

        ''' <summary>Handles an upload stream's disposal: noted in the debug log.</summary>
        Friend Shared Sub FileTransferProgress_Dispose(sender As Object, e As EventArgs)
            ___BRDebug.Append("Upload stream closed")
        End Sub

    End Class
End Namespace
