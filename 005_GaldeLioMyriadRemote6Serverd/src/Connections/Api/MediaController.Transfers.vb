Imports System.Net.Http
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadRemote6.Core

Namespace Connections.Api

    ''' <summary>
    ''' The controller's handlers for a file upload (MediaController.UploadMediaFileAndCreateTransportFile) and the start of a transport
    ''' file render (MediaController.UploadMediaFileAndCreateTransportFile/.TransportFileExportAndDownload), through the state classes of MediaController.ExportClosure.
    ''' </summary>
    Partial Public Class MediaController

        Partial Friend NotInheritable Class UploadProgressClosure
            ''' <summary>The transfer whose progress is reported.</summary>
            Friend TransferState As RemoteFileTransferState
            ''' <summary>The upload the transfer belongs to (its connection and stream).</summary>
            Friend Upload As UploadStreamClosure
        End Class

        ''' <summary>
        ''' An upload's progress (UploadMediaFile): reported on the request's session against its media
        ''' item's upload transfer.
        ''' </summary>
        Private Sub HandleWriteProgress(progress As Long, totalProgress As Long, streamObject As Object)
            Dim query = Request.GetQueryNameValuePairs().ToDictionary(Function(p) p.Key, Function(p) p.Value, StringComparer.OrdinalIgnoreCase)
            Dim sessionId As String = Nothing, mediaIdText As String = Nothing
            If Not query.TryGetValue("sessionId", sessionId) OrElse Not query.TryGetValue("mediaId", mediaIdText) Then Return
            Dim connection = RemoteConnectionManager.GetFromSessionId(sessionId)
            Dim transferState = connection?.FileTransfers?.FirstOrDefault(Function(t) TypeOf t.Transfer Is MediaFileUpload AndAlso t.MediaId.ToString = mediaIdText)
            If transferState Is Nothing OrElse totalProgress <= 0 Then Return
            Dim handler As New UploadProgressClosure With {.TransferState = transferState, .Upload = New UploadStreamClosure With {.Connection = connection, .ProgressStream = TryCast(streamObject, Common6.ReadWriteProgressStream)}}
            handler.OnProgressChanged(streamObject, New System.ComponentModel.ProgressChangedEventArgs(CInt(Math.Min(100, progress * 100 \ totalProgress)), Nothing))
        End Sub

        ''' <summary>The end of an upload's stream: the upload goes on to be finalised by UploadMediaFile, which reports it.</summary>
        Private Sub progress_Disposed(sender As Object, e As EventArgs)
        End Sub

        ''' <summary>
        ''' Renders the item's transport file for the connection's user: an earlier transport-file
        ''' conversion of the item is forgotten, the render is recorded as a conversion (so that a
        ''' second request finds it), then CreateTransportFileInternalAsync makes the file and caches it.
        ''' </summary>
        Private Async Function AddNewConversionProcess(requestGuid As Guid, rc As RemoteConnection, mediaId As Integer, lastModified As Date, params As MyriadMedia.ExportTransportFileParams) As Task
            Dim export As New ExportClosure With {.MediaId = mediaId, .Connection = rc, .ExportParams = If(params, New MyriadMedia.ExportTransportFileParams), .RequestTime = lastModified, .Controller = Me}
            For Each earlier In ConversionManager.Items.Where(AddressOf export.IsMatchingConversion).ToList
                ConversionManager.Remove(earlier.Key)
            Next
            ' The render's conversion, under the key CreateTransportFileInternalAsync reports it by.
            Dim conversion = ConversionManager.GetOrAdd(ConversionManager.GetConversionKey(mediaId, FilePartFlags.Media, TransferFormatEnum.RES_BWF_46))
            conversion.GUID = requestGuid
            conversion.MediaId = mediaId
            conversion.LoginName = rc.MyriadUser.LoginName
            conversion.ItemLastModified = lastModified
            conversion.Status = MyriadCore6.ConversionStatusEnum.InProgress
            Await New ExportTaskClosure With {.RequestGuid = requestGuid, .Export = export}.CreateTransportFileAsync()
        End Function

        ''' <summary>The program's shared log as a download hands it on (a request's controller holds none, as it holds no SharedMetrics).</summary>
        Friend SharedLogging As Common6.AppLog

    End Class

End Namespace

Partial Public Class RemoteConnection

    ''' <summary>The cancellation of each download the session runs, by its name.</summary>
    Public ReadOnly Property FileTransferCancellationTokenSource As New Concurrent.ConcurrentDictionary(Of String, Threading.CancellationTokenSource)

    ''' <summary>The conversions run for the session's downloads.</summary>
    Public ReadOnly Property FileTranscodes As New Concurrent.ConcurrentQueue(Of MediaFileConversionState)

    ''' <summary>Records a conversion for a download; one reported as a file transfer is shown among the session's transfers.</summary>
    Public Async Function AddFileTranscodeAsync(state As MediaFileConversionState) As Task
        If state Is Nothing Then Return
        FileTranscodes.Enqueue(state)
        If state.ReportAsFileTransfer Then
            Await AddFileTransferAsync(New RemoteFileTransferState With {.MediaTitle = state.MediaTitle, .Status = RemoteFileTransferState.StatusEnum.Converting, .Transfer = New MediaFileDownload})
        End If
    End Function

    ''' <summary>An upload's progress (bytes written of the expected total) as its transfer's.</summary>
    Public Sub TransferCompleteProgress(transferState As RemoteFileTransferState, transcodeFilename As String, filename As String, isUpload As Boolean, progress As Long, totalProgress As Long, streamObject As Object)
        If transferState Is Nothing OrElse totalProgress <= 0 Then Return
        SetTransferProgress(transferState, CInt(Math.Min(100, progress * 100 \ totalProgress)))
    End Sub

End Class

Partial Public Class RemoteEditEngine

    ''' <summary>The locations of the engine's database's files.</summary>
    Public ReadOnly Property FileLocations As SharedSettings.FileLocationsClass
        Get
            Return InternalMyriadDatabase?.FileLocations
        End Get
    End Property

    ''' <summary>The server's settings as its Web API's downloads read them.</summary>
    Friend ReadOnly Property SharedServerSettings As ServerApiSettings
        Get
            Return New ServerApiSettings With {.ApiListeningPort = WebControlPort}
        End Get
    End Property

    Friend Class ServerApiSettings
        ''' <summary>The port the server's Web API listens on.</summary>
        Public Property ApiListeningPort As Integer
    End Class

End Class

Partial Public Class RemoteFileTransferState
    ''' <summary>A conversion's progress (a preview's, MediaController.FinaliseUploadAndPreview) as this transfer's.</summary>
    Friend Sub ProgressUpdate(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs)
        Progress = e.ProgressPercentage
    End Sub
End Class
