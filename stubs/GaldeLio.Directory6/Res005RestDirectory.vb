' Stand-in for the maker's GaldeLio.Directory6 library (directory and security database client, not
' served by any registry): what part 005's Security Web API controller asks of the directory -- the
' token parameters as it makes them, the user a valid token stands for, security groups by their
' GUID, contacts by e-mail address, a contact's name and GUID, and a contact's stream URL. What callers
' write is kept by the open directory and read back.
Namespace GaldeLio.Directory6

    Partial Public Class Contact
        Public Property Email1 As String = ""
    End Class

    Partial Public Class SecurityGroup
        Public Property Guid As Guid = System.Guid.NewGuid
        Public Property Description As String = ""
    End Class

    Partial Public Class UserSecurityToken
        ''' <summary>The login name of the user the token was issued to.</summary>
        Public Property LoginName As String = ""
    End Class

    Partial Public Class IssueUserSecurityTokenParams
        Public Property TokenType As DirectoryDatabase.UserSecurityTokenTypeEnum

        Public Sub New()
        End Sub

        ''' <summary>A token for the user, with its name and type, valid for the duration given.</summary>
        Public Sub New(userGuid As Guid, tokenName As String, tokenType As DirectoryDatabase.UserSecurityTokenTypeEnum, duration As TimeSpan, issuedByLoginName As String)
            Me.UserGuid = userGuid
            Description = If(tokenName, "")
            Me.TokenType = tokenType
            ExpiresUtc = Date.UtcNow.Add(duration)
            Me.IssuedByLoginName = If(issuedByLoginName, "")
        End Sub
    End Class

    Partial Public Class DeleteTokenParams
        Public Sub New()
        End Sub

        Public Sub New(token As String, deletedByLoginName As String)
            Me.Token = If(token, "")
            Me.DeletedByLoginName = If(deletedByLoginName, "")
        End Sub
    End Class

    Partial Public Class RevokeTokenParams
        Public Sub New()
        End Sub

        Public Sub New(token As String, revokedByLoginName As String)
            Me.Token = If(token, "")
            Me.RevokedByLoginName = If(revokedByLoginName, "")
        End Sub
    End Class

    Partial Public Class DirectoryDatabase

        ''' <summary>The token and the user it stands for, when the token is known (and, unless asked for, neither revoked nor expired).</summary>
        Public Async Function ReadUserByValidTokenAsync(token As String, includeRevoked As Boolean, includeExpired As Boolean) As Task(Of Common6.ObjectResult(Of UserSecurityToken))
            Dim result = Await ReadUserSecurityTokenAsync(token)
            Dim found = result?.Result
            If found Is Nothing Then Return result
            If found.IsRevoked AndAlso Not includeRevoked Then Return New Common6.ObjectResult(Of UserSecurityToken)(Nothing, "The token has been revoked.")
            If found.ExpiresUtc < Date.UtcNow AndAlso Not includeExpired Then Return New Common6.ObjectResult(Of UserSecurityToken)(Nothing, "The token has expired.")
            found.LoginName = If(FindContact(Function(c) c.GUID = found.UserGuid)?.LoginName, "")
            Return New Common6.ObjectResult(Of UserSecurityToken)(found)
        End Function

        ''' <summary>The contacts whose e-mail address is the one given.</summary>
        Public Function ReadContactsByEmailAddressAsync(emailAddress As String) As Task(Of Common6.ObjectResult(Of List(Of Contact)))
            SyncLock _Contacts
                Return Task.FromResult(New Common6.ObjectResult(Of List(Of Contact))(_Contacts.Where(Function(c) Not c.IsDeleted AndAlso
                    String.Equals(c.Email1, emailAddress, StringComparison.OrdinalIgnoreCase)).ToList()))
            End SyncLock
        End Function

        ''' <summary>The contact's name and GUID (an empty name when there is no such contact).</summary>
        Public Function ReadContactNameAsync(reference As Integer, silentMode As Boolean) As Task(Of Tuple(Of String, Guid))
            Dim contact = FindContact(Function(c) c.Reference = reference)
            Return Task.FromResult(Tuple.Create(If(contact?.Name, ""), If(contact?.GUID, Guid.Empty)))
        End Function

        ''' <summary>Sets the contact's stream URL.</summary>
        Public Function WriteContactStreamUrlAsync(reference As Integer, streamUrl As String) As Task(Of Common6.BooleanResult)
            Dim contact = FindContact(Function(c) c.Reference = reference)
            If contact Is Nothing Then Return Task.FromResult(New Common6.BooleanResult(False, "The contact was not found."))
            contact.StreamUrl = If(streamUrl, "")
            contact.LastModifiedUtc = Date.UtcNow
            Return Task.FromResult(New Common6.BooleanResult(True))
        End Function

    End Class

End Namespace
