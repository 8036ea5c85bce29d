' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' media file transfers (their session; a download), transport-file export parameters, item file
' readings and previews that part 005's media Web API (MediaController .DownloadsAndStagingUpload, .FinaliseUploadAndPreview, .UploadMediaFileAndCreateTransportFile, .TransportFileExportAndDownload: downloads,
' uploads, previews, transport files) uses. No audio encoder is here: a preview fails saying so.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Interface IMediaFileTransfer
        ''' <summary>The session the file goes to or comes from.</summary>
        Property SessionId As String
    End Interface

    ''' <summary>A media file on its way between the server and a client: its session and its stream.</summary>
    Public MustInherit Class MediaFileTransfer
        Implements IMediaFileTransfer

        Public Property SessionId As String = "" Implements IMediaFileTransfer.SessionId
        ''' <summary>The file's stream while it is open (Nothing when the transfer holds none).</summary>
        Public ReadOnly Property FileStream As IO.Stream Implements IMediaFileTransfer.FileStream

        Public Sub Dispose() Implements IDisposable.Dispose
            FileStream?.Dispose()
        End Sub
    End Class

    ''' <summary>A file the server sends to a client.</summary>
    Public Class MediaFileDownload
        Inherits MediaFileTransfer
    End Class

    ''' <summary>A file a client sends to the server.</summary>
    Public Class MediaFileUpload
        Inherits MediaFileTransfer
    End Class

    Partial Public Class MyriadMedia
        Partial Public Class ExportTransportFileParams
            ''' <summary>Where the export reports its progress (Nothing: not reported).</summary>
            Public Property Progress As ProgressClass
        End Class
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadMedia
        ''' <summary>The item's file of that kind (the reading as ReadItemLocation's, silent).</summary>
        Public Function ReadItemLocation(mediaId As Integer, locationType As MyriadCore6.DataLocations.LocationTypeEnum) As String
            Return ReadItemLocation(mediaId, locationType, True)
        End Function

        Public Function ReadItem(mediaId As Integer) As MyriadMediaEngineCore6.MediaItem
            Return ReadItem(mediaId, True)
        End Function
    End Class

    Partial Public Class MyriadDatabaseBase
        Partial Public Class MediaSettings
            ''' <summary>The audio format files are sent in for a transfer format: the settings hold the primary format only, so that one.</summary>
            Public Function GetAudioFormat(transferFormat As Integer) As Multimedia6.AudioFormat
                Return PrimaryAudioFormat
            End Function
        End Class
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Media.Previews

    ''' <summary>Makes a preview (a compressed part) of an item's audio file: no audio encoder is here, so making one fails saying so.</summary>
    Public Class PreviewAudioFileCreator

        Public Delegate Sub ProgressChangedEventHandler(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs)
        Public Event ProgressChanged As ProgressChangedEventHandler

        Public Class CreatePreviewFileParams
            Public Property BitRate As Integer
            Public Property FilePart As Integer
            Public Property SourceFile As String = ""
            Public Property DestFile As String = ""
            ''' <summary>Where the preview starts and stops in the source (-1 second: its start or end).</summary>
            Public Property MediaStart As TimeSpan
            Public Property MediaEnd As TimeSpan
            ''' <summary>The program's list of temporary conversion files, which a made file joins.</summary>
            Public Property AppTempConversionFiles As List(Of String)
        End Class

        ''' <summary>The preview file's name once made.</summary>
        Public Function CreatePreview(params As CreatePreviewFileParams) As String
            If params Is Nothing OrElse Not IO.File.Exists(params.SourceFile) Then Throw New IO.FileNotFoundException("The item has no audio file to make a preview from.", params?.SourceFile)
            Throw New InvalidOperationException("No audio encoder is available here to make the preview.")
        End Function

    End Class

End Namespace
