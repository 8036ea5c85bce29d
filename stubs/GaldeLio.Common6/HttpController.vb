' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the one shared
' HttpClient that the parts send their web calls through.
Imports System.Net.Http

Namespace GaldeLio.Common6

    Partial Public Class HttpController

        Private Shared ReadOnly _Instance As New HttpClient()

        Public Shared ReadOnly Property Instance As HttpClient
            Get
                Return _Instance
            End Get
        End Property

    End Class

End Namespace
