' Stand-in for the maker's GaldeLio.Directory6 library (not served by any registry): the contacts
' with a login name, as part 005's schedule pieces of the remote edit hub list presenters from them.
Namespace GaldeLio.Directory6

    Partial Public Class DirectoryDatabase

        Public Function ReadContactsWithLoginNameAsync(silentMode As Boolean) As Task(Of List(Of Contact))
            SyncLock _Contacts
                Return Task.FromResult(_Contacts.Where(Function(c) Not String.IsNullOrEmpty(c.LoginName)).ToList())
            End SyncLock
        End Function

    End Class

End Namespace
