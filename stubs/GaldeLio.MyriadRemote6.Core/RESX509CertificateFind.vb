' Stand-in for the maker's GaldeLio.MyriadRemote6.Core library (not served by any registry): the
' certificate look-ups the remote edit server (part 005) makes at start, done in the store for real.
Imports System.Security.Cryptography.X509Certificates

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public NotInheritable Class RESX509Certificate

        ''' <summary>The first certificate in the store whose friendly name is the given name, or Nothing.</summary>
        Public Shared Function FindByFriendlyName(storeName As StoreName, storeLocation As StoreLocation, friendlyName As String) As X509Certificate2
            Return Find(storeName, storeLocation, Function(c) String.Equals(c.FriendlyName, friendlyName, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>The first certificate in the store whose subject is CN=the given name, or Nothing.</summary>
        Public Shared Function FindBySubjectName(storeName As StoreName, storeLocation As StoreLocation, subjectName As String) As X509Certificate2
            Return Find(storeName, storeLocation, Function(c) String.Equals(c.GetNameInfo(X509NameType.SimpleName, False), subjectName, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Shared Function Find(storeName As StoreName, storeLocation As StoreLocation, match As Func(Of X509Certificate2, Boolean)) As X509Certificate2
            Dim store As New X509Store(storeName, storeLocation)
            Try
                store.Open(OpenFlags.ReadOnly)
                Return store.Certificates.Cast(Of X509Certificate2).FirstOrDefault(match)
            Catch ex As Exception
                Return Nothing
            Finally
                store.Close()
            End Try
        End Function

    End Class

End Namespace
