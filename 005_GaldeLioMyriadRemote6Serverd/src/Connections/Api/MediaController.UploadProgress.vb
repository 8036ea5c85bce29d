Imports GaldeLio.Common6

Namespace Connections.Api
    Partial Public Class MediaController

        ''' <summary>
        ''' Handles an upload stream's write progress (MediaController.ImportSessionListFile hands the stream's WriteProgress
        ''' to it): the bytes written, of those expected, go to the debug log.
        ''' </summary>
        Friend Shared Sub FileTransferProgress_Write(progress As Long, totalProgress As Long, streamObject As Object)
            ___BRDebug.Append($"Upload progress: {progress} of {totalProgress} bytes")
        End Sub

        ''' <summary>Handles an upload stream's disposal: noted in the debug log.</summary>
        Friend Shared Sub FileTransferProgress_Dispose(sender As Object, e As EventArgs)
            ___BRDebug.Append("Upload stream closed")
        End Sub

    End Class
End Namespace
