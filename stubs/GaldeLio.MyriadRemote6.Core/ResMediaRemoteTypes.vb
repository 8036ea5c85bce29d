' Stand-in for the maker's GaldeLio.MyriadRemote6.Core library (not served by any registry): the
' file parts and transfer formats of the remote edit server's media downloads, uploads and previews
' (part 005's media Web API), and what those actions answer. Plain data.
Namespace GaldeLio.MyriadRemote6.Core

    ''' <summary>Which parts of a media item a transfer carries.</summary>
    <Flags>
    Public Enum FilePartFlags
        None = 0
        Audio = 1
        Intro = 2
        Outro = 4
        Preview = 8
        PreviewIntro = 16
        PreviewExtro = 32
        Graphics = 64
        Text = 128
        Subtitles = 256
        IMX = 512
        TransportFile = 1024
        Media = Audio Or Graphics Or Text
    End Enum

    ''' <summary>The format a media file is sent in.</summary>
    Public Enum TransferFormatEnum
        Original = 0
        Compressed = 1
        RES_BWF_46 = 2
        TransportFile = 3
        seFileThis = 4
    End Enum

    ''' <summary>The format of a file a client uploads.</summary>
    Public Enum TransferFileFormatEnum
        Wav = 0
        Mp3 = 1
        Opus = 2
    End Enum

    Public Class UploadMediaFileResult
        Public Property Success As Boolean
        Public Property MediaId As Integer
    End Class

    Public Class CreateMediaFilePreviewStatus
        Public Property RequestGuid As String = ""
    End Class

End Namespace

Namespace GaldeLio.MyriadRemote6.Core.Extensions

    Public Module RemoteExtensions
        ''' <summary>The enum member's Description attribute, else its name.</summary>
        <Runtime.CompilerServices.Extension>
        Public Function EnumDescription(value As [Enum]) As String
            Return GaldeLio.Common6.EnumFunctions.EnumDescription(value)
        End Function
    End Module

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Class CreateMediaFilePreviewStatus
        Public Property RequiresConversion As Boolean
        Public Property ConversionGuid As String
    End Class

    ''' <summary>The media file conversions running for the remote clients, by their key (item, part, format) and their GUID.</summary>
    Public NotInheritable Class ConversionManager

        Private Shared ReadOnly _ByKey As New Concurrent.ConcurrentDictionary(Of String, MyriadCore6.ConversionProgress)

        Public Shared Function GetConversionKey(mediaId As Integer, filePart As FilePartFlags, format As TransferFormatEnum) As String
            Return $"{mediaId}:{CInt(filePart)}:{CInt(format)}"
        End Function

        Public Shared Function GetStatusFromKey(key As String) As MyriadCore6.ConversionProgress
            Dim progress As MyriadCore6.ConversionProgress = Nothing
            Return If(_ByKey.TryGetValue(key, progress), progress, Nothing)
        End Function

        Public Shared Function GetStatusFromGuid(guid As Guid) As MyriadCore6.ConversionProgress
            Return _ByKey.Values.FirstOrDefault(Function(p) p.GUID = guid)
        End Function

        ''' <summary>The conversion under the key, started (waiting) when there is none.</summary>
        Public Shared Function GetOrAdd(key As String) As MyriadCore6.ConversionProgress
            Return _ByKey.GetOrAdd(key, Function(k) New MyriadCore6.ConversionProgress With {.RequestGuid = Guid.NewGuid.ToString})
        End Function

        Public Shared Sub Update(conversion As MyriadCore6.ConversionProgress, progress As Single, watch As Stopwatch, errorMessage As String)
            If conversion Is Nothing Then Return
            conversion.Update(conversion.MediaId, CInt(progress))
            conversion.SetWatch(watch)
            conversion.SetError(errorMessage)
        End Sub

        Public Shared Sub SetItemStatus(key As String, progress As Integer, status As MyriadCore6.ConversionStatusEnum)
            Dim conversion = GetOrAdd(key)
            conversion.Update(conversion.MediaId, progress)
            conversion.Status = status
        End Sub

        ''' <summary>Forgets the conversion with the GUID (or under the key).</summary>
        Public Shared Sub Remove(guidOrKey As String)
            Dim progress As MyriadCore6.ConversionProgress = Nothing
            If _ByKey.TryRemove(If(guidOrKey, ""), progress) Then Return
            For Each entry In _ByKey.Where(Function(e) String.Equals(e.Value.GUID.ToString, guidOrKey, StringComparison.OrdinalIgnoreCase) OrElse e.Value.RequestGuid = guidOrKey).ToList
                _ByKey.TryRemove(entry.Key, progress)
            Next
        End Sub

    End Class

    ''' <summary>Tells a client how its conversion is going: the progress is kept on the conversion, which the client reads (GetFileConversionProgress); nothing is pushed from here.</summary>
    Public Module RemoteEventHandlers
        Public Sub ReportConversionRateChanged(connection As Object, conversion As MyriadCore6.ConversionProgress)
            Debug.WriteLine($"Conversion {conversion?.GUID}: {conversion?.Progress}%")
        End Sub
    End Module

End Namespace
