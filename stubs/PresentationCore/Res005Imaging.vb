' Stand-in for WPF's PresentationCore under Mono (see PresentationCore.vbproj): the bitmap types part
' 009's news icon export names (part 005 runs it at start). With WPF's shapes: an image made from a
' stream, a frame of it, and a PNG encoder whose Save writes the first frame's image bytes as read.
Imports System.IO
Imports System.Reflection

<Assembly: AssemblyVersion("4.0.0.0")>

Namespace System.Windows.Media.Imaging

    Public MustInherit Class BitmapSource
        ''' <summary>The encoded image this source was read from (Nothing when it has none).</summary>
        Friend MustOverride ReadOnly Property EncodedBytes As Byte()
    End Class

    Public Class BitmapImage
        Inherits BitmapSource

        Public Property StreamSource As Stream

        Friend Overrides ReadOnly Property EncodedBytes As Byte()
            Get
                If StreamSource Is Nothing Then Return Nothing
                Using copy As New MemoryStream
                    StreamSource.Position = 0
                    StreamSource.CopyTo(copy)
                    Return copy.ToArray
                End Using
            End Get
        End Property
    End Class

    Public Class BitmapFrame
        Inherits BitmapSource

        Private ReadOnly _Source As BitmapSource

        Private Sub New(source As BitmapSource)
            _Source = source
        End Sub

        Public Shared Function Create(source As BitmapSource) As BitmapFrame
            Return New BitmapFrame(source)
        End Function

        Friend Overrides ReadOnly Property EncodedBytes As Byte()
            Get
                Return _Source?.EncodedBytes
            End Get
        End Property
    End Class

    Public MustInherit Class BitmapEncoder
        Public ReadOnly Property Frames As IList(Of BitmapFrame) = New List(Of BitmapFrame)

        ''' <summary>Writes the first frame's image as it was read (no re-encoding is done here).</summary>
        Public Sub Save(stream As Stream)
            Dim bytes = Frames.FirstOrDefault()?.EncodedBytes
            If bytes Is Nothing Then Throw New InvalidOperationException("The frame has no image data")
            stream.Write(bytes, 0, bytes.Length)
        End Sub
    End Class

    Public Class PngBitmapEncoder
        Inherits BitmapEncoder
    End Class

End Namespace
