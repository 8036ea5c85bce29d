' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the small file and
' text helpers the remote edit server's engine (part 005) calls at start. They do the work for real.
Namespace GaldeLio.Common6

    Public Enum CheckDirectoryResultsEnum
        Success
        NotFound
        Invalid
        IsValid = Success
    End Enum

    Partial Public Module ModGeneral

        ''' <summary>Whether the folder exists; with create, a missing folder is made first.</summary>
        Public Function CheckDirectoryIsValid(path As String) As CheckDirectoryResultsEnum
            Return CheckDirectoryIsValid(path, False)
        End Function

        Public Function CheckDirectoryIsValid(path As String, create As Boolean) As CheckDirectoryResultsEnum
            If String.IsNullOrWhiteSpace(path) Then Return CheckDirectoryResultsEnum.Invalid
            Try
                If IO.Directory.Exists(path) Then Return CheckDirectoryResultsEnum.Success
                If Not create Then Return CheckDirectoryResultsEnum.NotFound
                IO.Directory.CreateDirectory(path)
                Return CheckDirectoryResultsEnum.Success
            Catch ex As Exception
                Return CheckDirectoryResultsEnum.Invalid
            End Try
        End Function

    End Module

    Partial Public Class SharedMethods

        ''' <summary>Deletes the folder and everything in it, trying up to the given number of times.</summary>
        Public Shared Function DeleteDirectoryAndContent(path As String, attempts As Integer) As Boolean
            For attempt = 1 To Math.Max(1, attempts)
                Try
                    If IO.Directory.Exists(path) Then IO.Directory.Delete(path, True)
                    Return True
                Catch ex As IO.IOException
                    Threading.Thread.Sleep(10)
                Catch ex As UnauthorizedAccessException
                    Threading.Thread.Sleep(10)
                End Try
            Next
            Return False
        End Function

    End Class

End Namespace
