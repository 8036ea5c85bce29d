' Stand-in for Microsoft.Owin.Cors (no registry serves it here): the CORS options and UseCors, which
' accept their configuration and keep it in the app's properties; no CORS headers are added.
Namespace Microsoft.Owin.Cors

    Public Class CorsOptions

        ''' <summary>Any origin, header and method.</summary>
        Public Shared ReadOnly Property AllowAll As New CorsOptions With {.AllowsAll = True}

        Public Property AllowsAll As Boolean

    End Class

End Namespace

Namespace Owin

    Public Module CorsExtensions

        <Runtime.CompilerServices.Extension>
        Public Function UseCors(app As IAppBuilder, options As Microsoft.Owin.Cors.CorsOptions) As IAppBuilder
            app.Properties("cors.Options") = options
            Return app
        End Function

    End Module

End Namespace
