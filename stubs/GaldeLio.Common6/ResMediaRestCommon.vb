' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): result members and
' small file and text helpers the remote edit server's media pieces (part 005: MediaController and
' ConnectionSr-Media pieces) call. The helpers do their work for real.
Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6

    Partial Public Class GuidResult
        ''' <summary>The ids of other work the outcome concerns (for example the tasks that block it).</summary>
        Public Property RelatedGuids As List(Of Guid)
    End Class

    Partial Public Class BooleanResult
        ''' <summary>A failed result with the message and the exception that caused it.</summary>
        Public Sub New(failMessage As String, exception As Exception)
            Me.New(False, failMessage, exception)
        End Sub
    End Class

    Partial Public Module ModGeneral

        <Extension>
        Public Function ToInvariantString(value As Long) As String
            Return value.ToString(Globalization.CultureInfo.InvariantCulture)
        End Function

    End Module

    Partial Public Module ___BRGeneral

        ''' <summary>The file's length in bytes (a folder's: its files' together), or 0 when there is neither. Called on the path, qualified or not.</summary>
        <Extension>
        Public Function GetFileLength(path As String) As Long
            If IO.File.Exists(path) Then Return New IO.FileInfo(path).Length
            If IO.Directory.Exists(path) Then Return New IO.DirectoryInfo(path).EnumerateFiles("*", IO.SearchOption.AllDirectories).Sum(Function(f) f.Length)
            Return 0L
        End Function

    End Module

End Namespace
