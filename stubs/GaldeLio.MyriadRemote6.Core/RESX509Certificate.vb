' Stand-in for the maker's GaldeLio.MyriadRemote6.Core library (not served by any registry):
' certificate store helpers of the remote edit server, doing the store work for real.
Imports System.Security.Cryptography.X509Certificates

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public NotInheritable Class RESX509Certificate

        Private Sub New()
        End Sub

        ''' <summary>Removes from each store every certificate whose friendly name is the given name.</summary>
        Public Shared Sub PurgePreviousByFriendlyName(stores As IEnumerable(Of X509Store), friendlyName As String)
            Purge(stores, Function(c) String.Equals(c.FriendlyName, friendlyName, StringComparison.OrdinalIgnoreCase))
        End Sub

        ''' <summary>Removes from each store every certificate whose subject is CN=the given name.</summary>
        Public Shared Sub PurgePreviousBySubject(stores As IEnumerable(Of X509Store), subjectName As String)
            Purge(stores, Function(c) String.Equals(c.GetNameInfo(X509NameType.SimpleName, False), subjectName, StringComparison.OrdinalIgnoreCase))
        End Sub

        Private Shared Sub Purge(stores As IEnumerable(Of X509Store), match As Func(Of X509Certificate2, Boolean))
            For Each store As X509Store In stores
                store.Open(OpenFlags.ReadWrite)
                Try
                    For Each cert As X509Certificate2 In store.Certificates.Cast(Of X509Certificate2).Where(match).ToList
                        store.Remove(cert)
                    Next
                Finally
                    store.Close()
                End Try
            Next
        End Sub

    End Class

End Namespace
