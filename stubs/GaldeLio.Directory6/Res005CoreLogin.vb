' Stand-in for the maker's GaldeLio.Directory6 library (not served by any registry): the login check
' part 005's hub makes (UserValidator), the one-time-code parts of multi-factor sign-in, and the
' directory members its login, password and security pieces read. The check is done for real
' against the contacts the directory in use holds in memory (login allowed, password's MD5); the
' contact validated carries its group's permissions.
Imports System.Security
Imports System.Security.Cryptography

Namespace GaldeLio.Directory6

    Partial Public Class DirectoryDatabase

        ''' <summary>The directory opened last by this program (OpenDefaultDatabaseAsync): the one users sign in against.</summary>
        Public Shared Property Current As DirectoryDatabase

        Private ReadOnly _OtpKeys As New Dictionary(Of Integer, String)

        Public Function ChangeUserPasswordAsync(contactReference As Integer, newPassword As String) As Task(Of Boolean)
            Return ChangeUserPasswordAsync(contactReference, newPassword, True, True)
        End Function

        ''' <summary>The user's one-time-code key ("" when the user has none).</summary>
        Public Function ReadUserOTPKeyAsync(contactReference As Integer) As Task(Of String)
            SyncLock _OtpKeys
                Dim key As String = Nothing
                Return Task.FromResult(If(_OtpKeys.TryGetValue(contactReference, key), key, ""))
            End SyncLock
        End Function

        ''' <summary>The issuer an authenticator app shows: the directory's name.</summary>
        Public Function GetOTPIssuer() As String
            Return DatabaseName
        End Function

        ''' <summary>The label an authenticator app shows for the user.</summary>
        Public Function GetOTPLabel(loginName As String) As String
            Return $"{DatabaseName}:{loginName}"
        End Function

        ''' <summary>The contact that may log in with the name and password, with its group's permissions, or Nothing.</summary>
        Friend Function FindLoginContact(loginName As String, password As String) As Contact
            Dim hash = DirectoryShared.CreateMd5Hash(If(password, ""))
            Return WithGroupPermissions(FindContact(Function(c) c.AllowLogin AndAlso String.Equals(c.LoginName, loginName, StringComparison.OrdinalIgnoreCase) AndAlso
                                                        String.Equals(c.PasswordMd5, hash, StringComparison.OrdinalIgnoreCase)))
        End Function

    End Class

    Partial Public Class Contact
        Public Property LoginDisableMFA As Boolean
    End Class

    ''' <summary>A login that needs its one-time code before it can go on.</summary>
    Public Class OTPCodeNeededException
        Inherits SecurityException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>Checks a user's name and password against the directory users sign in against.</summary>
    Public Class UserValidator

        Public Property Contact As Contact

        ''' <summary>Throws a SecurityException unless the contact may log in with the password (and, with MFA, gave a code).</summary>
        Public Sub ValidateWithConnectionType(userName As String, password As String, isMfaEnabled As Boolean, userCode As String, isSoftwareAccount As Boolean, connectionType As Object, sessionId As String)
            Dim directory = DirectoryDatabase.Current
            If directory Is Nothing Then Throw New SecurityException("No user directory is open")
            Dim found = directory.FindLoginContact(userName, password)
            If found Is Nothing Then Throw New SecurityException("The user name or password is not correct")
            If isMfaEnabled AndAlso Not found.LoginDisableMFA AndAlso String.IsNullOrWhiteSpace(userCode) Then
                Throw New OTPCodeNeededException("A one-time code is needed")
            End If
            Contact = found
        End Sub

    End Class

    ''' <summary>Multi-factor sign-in helpers.</summary>
    Public NotInheritable Class MFAHandler

        Private Const Base32Alphabet As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567"

        ''' <summary>A new random one-time-code key (160 bits, Base32 as authenticator apps take it).</summary>
        Public Shared Function GenerateOTPKey() As String
            Dim bytes(19) As Byte
            Using rng = RandomNumberGenerator.Create()
                rng.GetBytes(bytes)
            End Using
            Dim text As New Text.StringBuilder
            Dim buffer = 0, bits = 0
            For Each b In bytes
                buffer = (buffer << 8) Or b
                bits += 8
                While bits >= 5
                    text.Append(Base32Alphabet((buffer >> (bits - 5)) And 31))
                    bits -= 5
                End While
            Next
            If bits > 0 Then text.Append(Base32Alphabet((buffer << (5 - bits)) And 31))
            Return text.ToString
        End Function

    End Class

End Namespace

Namespace GaldeLio.Directory6

    Partial Public Class DirectoryDatabase
        ''' <summary>What a user security token stands for.</summary>
        Public Enum UserSecurityTokenTypeEnum
            None = 0
            OpenApi = 1
        End Enum
    End Class

    ''' <summary>A token a user signs in with in place of a password.</summary>
    Public Class UserSecurityToken
        Public Property Token As String = ""
        Public Property Name As String = ""
        Public Property TokenType As DirectoryDatabase.UserSecurityTokenTypeEnum
        Public Property ExpiresUtc As Date
    End Class

    ''' <summary>
    ''' The directory's contact categories under the name part 005 gives them (Directory6.Category);
    ''' kept in a module so that other parts' unqualified Category stays the news library's.
    ''' </summary>
    <Microsoft.VisualBasic.HideModuleName>
    Public Module DirectoryCategories
        ''' <summary>A contact category and the categories under it.</summary>
        Public Class Category
            Public Property Reference As Integer
            Public Property Name As String = ""
            Public Property Categories As New List(Of Category)
        End Class
    End Module

End Namespace
