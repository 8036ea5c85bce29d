' Stand-in for the maker's GaldeLio.MyriadCore6 library (not served by any registry): what the
' remote edit server (part 005) reads of a registered location to reach an auto-importer's Web API
' (part 004): its kind of software, when it last registered, the address to reach it on, and the
' auto-importer's Web API address (the port and path part 004 serves it on). Plain data.
Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class LocationInfo

        Public Property SoftwareType As SoftwareTypeEnum
        Public Property LastUsedUtc As Date

        ''' <summary>The address other machines reach the location on: the network (machine) name it registered with.</summary>
        Public Function GetSuggestedNetworkConnectionAddress() As String
            Return NetworkName
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadCore6.Connections

    Partial Public Class SharedFn

        ''' <summary>The port part 004's Web API answers on (it serves on 9180; a setting may point callers elsewhere).</summary>
        Public Shared Property AutoImporterOpenApiPort As Integer = 9180

        ''' <summary>The base address of an auto-importer's Web API on a host, for example http://host:9180/BrMyriadAutoImporter/v6/api/.</summary>
        Public Shared Function GetAutoImporterOpenApiEndpoint(address As String, port As Integer?, useHttps As Boolean) As String
            Return $"{If(useHttps, "https", "http")}://{address}:{If(port, AutoImporterOpenApiPort)}/{AutoImporterServiceBasePath}/api/"
        End Function

    End Class

End Namespace
