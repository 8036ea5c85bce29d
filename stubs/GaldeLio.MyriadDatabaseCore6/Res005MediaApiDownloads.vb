' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): what
' part 005's media Web API (MediaController.DownloadsAndStagingUpload) needs to send a media item's files to a client: the
' state of a file converted for a download, the download's source and the helper that answers the
' request with the file. A file is sent as stored; no audio converter is here, so a download that
' asks for another audio format is refused saying so.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Principal
Imports System.Threading
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>A media file being converted for a client, reported as a file transfer when asked.</summary>
    Public Class MediaFileConversionState
        Public Enum StatusEnum
            Initialised
            Converting
            Completed
            Failed
        End Enum

        Public Property MediaTitle As String = ""
        Public Property TargetFileName As String = ""
        Public Property SourceFileName As String = ""
        ''' <summary>What the source's codec says of its audio (Nothing when it is not known).</summary>
        Public Property AudioMetadata As Object
        Public Property Status As StatusEnum
        Public Property ReportAsFileTransfer As Boolean
    End Class

    ''' <summary>Where a download comes from and who asked: the session's connection, the program's log and metrics, and the request.</summary>
    Public Class FileDownloadFromMyriad
        Public ReadOnly Property Connection As Object
        Public ReadOnly Property Logging As BluebirdSharedLogging
        Public ReadOnly Property Metrics As BluebirdSharedMetrics
        Public ReadOnly Property RequestUrl As String
        Public ReadOnly Property Parameters As IEnumerable(Of KeyValuePair(Of String, String))
        Public ReadOnly Property Url As Object
        Public ReadOnly Property WebApiUrl As String
        Public ReadOnly Property FileName As String

        Public Sub New(connection As Object, logging As BluebirdSharedLogging, metrics As BluebirdSharedMetrics, requestUrl As String, parameters As IEnumerable(Of KeyValuePair(Of String, String)), url As Object, webApiUrl As String, fileName As String)
            Me.Connection = connection
            Me.Logging = logging
            Me.Metrics = metrics
            Me.RequestUrl = requestUrl
            Me.Parameters = parameters
            Me.Url = url
            Me.WebApiUrl = webApiUrl
            Me.FileName = fileName
        End Sub
    End Class

    Public NotInheritable Class DownloadHelper

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The answer to a download request: the file as an attachment (its name escaped), or a
        ''' refusal when the file is missing, the download was cancelled, or a format other than the
        ''' stored one (Original 0, as-is 4 in part 005's TransferFormatEnum) is asked for.
        ''' </summary>
        Public Shared Function ProcessRequest(source As FileDownloadFromMyriad, user As IPrincipal, filePath As String, encodedFileName As String, isSensitiveAudio As Boolean,
                                              transferFormat As Integer, convertIfNeeded As Boolean, fileLength As Long, fileName As String, tag As String, sessionId As String,
                                              cancellation As CancellationTokenSource, fileLocations As Object) As HttpResponseMessage
            If cancellation IsNot Nothing AndAlso cancellation.IsCancellationRequested Then Return New HttpResponseMessage(HttpStatusCode.Gone) With {.Content = New StringContent("The download was cancelled.")}
            If Not IO.File.Exists(filePath) Then Return New HttpResponseMessage(HttpStatusCode.NotFound) With {.Content = New StringContent($"{fileName} not found")}
            If convertIfNeeded AndAlso transferFormat <> 0 AndAlso transferFormat <> 4 AndAlso Not String.Equals(IO.Path.GetExtension(filePath).TrimStart("."c), ModGeneral.GetExtension(transferFormat), StringComparison.OrdinalIgnoreCase) Then
                Return New HttpResponseMessage(HttpStatusCode.NotImplemented) With {.Content = New StringContent("No audio converter is available here to send the file in that format.")}
            End If
            Dim response As New HttpResponseMessage(HttpStatusCode.OK) With {.Content = New StreamContent(New IO.FileStream(filePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read))}
            response.Content.Headers.ContentType = New MediaTypeHeaderValue(ContentTypeOf(filePath))
            response.Content.Headers.ContentDisposition = New ContentDispositionHeaderValue("attachment") With {.FileName = encodedFileName}
            Return response
        End Function

        Private Shared Function ContentTypeOf(filePath As String) As String
            Select Case IO.Path.GetExtension(filePath).ToLowerInvariant
                Case ".wav" : Return "audio/wav"
                Case ".mp3" : Return "audio/mpeg"
                Case ".opus", ".ogg" : Return "audio/ogg"
                Case ".txt" : Return "text/plain"
                Case ".jpg", ".jpeg" : Return "image/jpeg"
                Case ".png" : Return "image/png"
                Case Else : Return "application/octet-stream"
            End Select
        End Function

    End Class

End Namespace
