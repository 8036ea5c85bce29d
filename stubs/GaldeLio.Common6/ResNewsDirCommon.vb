' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): helpers part 005's
' directory and database pieces call -- a result's success check, a copy of a result, and the
' TripleDES text sealing of user parameters (keyed by a session). They do their work for real.
Imports System.Security.Cryptography
Imports System.Text

Namespace GaldeLio.Common6

    Public Module ResultChecks

        ''' <summary>True when the result is there and succeeded.</summary>
        Public Function IsSuccess(result As ResultBase) As Boolean
            Return result IsNot Nothing AndAlso result.Success
        End Function

    End Module

    Partial Public Class ObjectResult(Of T)

        ''' <summary>A copy of another result: its value, success, message and exception.</summary>
        Public Sub New(source As ObjectResult(Of T))
            If source Is Nothing Then Exit Sub
            Result = source.Result
            Success = source.Success
            ErrorMessage = source.ErrorMessage
            Exception = source.Exception
        End Sub

    End Class

    ''' <summary>Seals text with TripleDES under a key phrase (the key and IV come from the phrase's SHA-1 hash), as Base64.</summary>
    Public NotInheritable Class Simple3Des

        Private ReadOnly _Des As New TripleDESCryptoServiceProvider

        Public Sub New(key As String)
            _Des.Key = TruncateHash(key, _Des.KeySize \ 8)
            _Des.IV = TruncateHash("", _Des.BlockSize \ 8)
        End Sub

        Private Shared Function TruncateHash(key As String, length As Integer) As Byte()
            Using sha1 As New SHA1CryptoServiceProvider
                Dim hash = sha1.ComputeHash(Encoding.Unicode.GetBytes(If(key, "")))
                ReDim Preserve hash(length - 1)
                Return hash
            End Using
        End Function

        Public Function EncryptData(plaintext As String) As String
            Dim bytes = Encoding.Unicode.GetBytes(If(plaintext, ""))
            Using ms As New IO.MemoryStream, encStream As New CryptoStream(ms, _Des.CreateEncryptor(), CryptoStreamMode.Write)
                encStream.Write(bytes, 0, bytes.Length)
                encStream.FlushFinalBlock()
                Return Convert.ToBase64String(ms.ToArray)
            End Using
        End Function

        Public Function DecryptData(encryptedText As String) As String
            Dim bytes = Convert.FromBase64String(If(encryptedText, ""))
            Using ms As New IO.MemoryStream, decStream As New CryptoStream(ms, _Des.CreateDecryptor(), CryptoStreamMode.Write)
                decStream.Write(bytes, 0, bytes.Length)
                decStream.FlushFinalBlock()
                Return Encoding.Unicode.GetString(ms.ToArray)
            End Using
        End Function

    End Class

End Namespace
