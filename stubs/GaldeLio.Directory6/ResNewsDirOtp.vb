' Stand-in for the maker's GaldeLio.Directory6 library (directory and security database client, not
' served by any registry): a user's one-time-code key set or cleared, and a code checked against it
' for real (time-based one-time codes, RFC 6238), as part 005's OTP enrol and disable pieces call them.
Imports System.Security.Cryptography

Namespace GaldeLio.Directory6

    Partial Public Class DirectoryDatabase

        Public Enum VerifyUserOTPCodeResult
            Success
            InvalidCode
            NotEnabled
        End Enum

        ''' <summary>Checks a one-time code against the user's key (NotEnabled when the user has none).</summary>
        Public Async Function VerifyUserOTPCodeAsync(contactReference As Integer, userCode As String) As Task(Of VerifyUserOTPCodeResult)
            Dim key = Await ReadUserOTPKeyAsync(contactReference)
            If String.IsNullOrEmpty(key) Then Return VerifyUserOTPCodeResult.NotEnabled
            Return If(MFAHandler.VerifyOTPCode(key, userCode), VerifyUserOTPCodeResult.Success, VerifyUserOTPCodeResult.InvalidCode)
        End Function

        Public Function ChangeUserOTPKeyAsync(contactReference As Integer, key As String) As Task(Of Boolean)
            If FindContact(Function(c) c.Reference = contactReference) Is Nothing Then Return Task.FromResult(False)
            SyncLock _OtpKeys
                If String.IsNullOrEmpty(key) Then _OtpKeys.Remove(contactReference) Else _OtpKeys(contactReference) = key
            End SyncLock
            Return Task.FromResult(True)
        End Function

    End Class

    Partial Public Class MFAHandler

        ''' <summary>True when the code is the key's time-based one-time code (RFC 6238: HMAC-SHA1, 30 s steps, 6 digits) for now or the step either side.</summary>
        Public Shared Function VerifyOTPCode(base32Key As String, userCode As String) As Boolean
            If String.IsNullOrWhiteSpace(base32Key) OrElse String.IsNullOrWhiteSpace(userCode) Then Return False
            Dim key As New List(Of Byte)
            Dim buffer = 0, bits = 0
            For Each ch In base32Key.Trim().TrimEnd("="c).ToUpperInvariant()
                Dim value = Base32Alphabet.IndexOf(ch)
                If value < 0 Then Return False
                buffer = (buffer << 5) Or value
                bits += 5
                If bits >= 8 Then
                    key.Add(CByte((buffer >> (bits - 8)) And 255))
                    bits -= 8
                End If
            Next
            Dim stepNow = CLng(Math.Floor((Date.UtcNow - New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds / 30))
            Using hmac As New HMACSHA1(key.ToArray())
                For offset = -1 To 1
                    Dim counter = BitConverter.GetBytes(stepNow + offset)
                    If BitConverter.IsLittleEndian Then Array.Reverse(counter)
                    Dim hash = hmac.ComputeHash(counter)
                    Dim start = hash(hash.Length - 1) And 15
                    Dim code = ((CInt(hash(start)) And 127) << 24 Or CInt(hash(start + 1)) << 16 Or CInt(hash(start + 2)) << 8 Or CInt(hash(start + 3))) Mod 1000000
                    If code.ToString("000000") = userCode.Trim() Then Return True
                Next
            End Using
            Return False
        End Function

    End Class

End Namespace
