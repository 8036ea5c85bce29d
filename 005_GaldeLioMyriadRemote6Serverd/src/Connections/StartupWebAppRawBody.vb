Imports System.Web.Http
Imports Owin

Namespace Connections

    ''' <summary>
    ''' The Web API pipeline of this server's StartupWebApp (part 008's file, which this part builds
    ''' under its own namespace): the OWIN host's UseWebApi, with this part's RawBodyHandler first, so
    ''' that the actions that read the raw request body (Media/UpdateMediaItem, Log/AddHour) find it in
    ''' the request's "RawBody" property. Being in StartupWebApp's own namespace, this UseWebApi is the
    ''' one its Configuration calls.
    ''' </summary>
    Friend Module StartupWebAppRawBody

        <Runtime.CompilerServices.Extension>
        Friend Function UseWebApi(app As IAppBuilder, config As HttpConfiguration) As IAppBuilder
            config.MessageHandlers.Add(New RawBodyHandler)
            Return WebApiAppBuilderExtensions.UseWebApi(app, config)
        End Function

    End Module

End Namespace
