' Stand-in for OWIN (the Owin package), which no registry serves here: the application builder
' interface that a Startup class's Configuration(app) receives from WebApp.Start.
Namespace Owin

    ''' <summary>What a Startup class configures: the request pipeline of one self-hosted URL.</summary>
    Public Interface IAppBuilder

        ''' <summary>Values shared by the pieces that configure the pipeline.</summary>
        ReadOnly Property Properties As IDictionary(Of String, Object)

        ''' <summary>Adds a piece to the end of the pipeline. This stand-in takes an HttpMessageHandler (or an HttpMessageInvoker); each request goes to the pieces in order until one answers with something other than 404.</summary>
        Function Use(middleware As Object, ParamArray args() As Object) As IAppBuilder

    End Interface

End Namespace
