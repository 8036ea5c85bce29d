' Stand-in for Swashbuckle.Core (Swagger for Web API), which no registry serves here: EnableSwagger
' and EnableSwaggerUi run the caller's configuration and keep what it sets. No Swagger document or
' page is served.
Imports System.Net.Http
Imports System.Web.Http

Namespace Swashbuckle.Application

    Public Module HttpConfigurationExtensions

        ''' <summary>
        ''' Only stores the docs settings in the configuration's properties, whereas Swashbuckle
        ''' also maps a route that serves the Swagger document; no route is added here.
        ''' </summary>
        <Runtime.CompilerServices.Extension>
        Public Function EnableSwagger(httpConfig As HttpConfiguration, configure As Action(Of SwaggerDocsConfig)) As SwaggerEnabledConfiguration
            Dim docsConfig As New SwaggerDocsConfig
            configure?.Invoke(docsConfig)
            httpConfig.Properties("swagger.DocsConfig") = docsConfig
            Return New SwaggerEnabledConfiguration(httpConfig)
        End Function

    End Module

    Public Class SwaggerEnabledConfiguration

        Private ReadOnly _HttpConfig As HttpConfiguration

        Public Sub New(httpConfig As HttpConfiguration)
            _HttpConfig = httpConfig
        End Sub

        ''' <summary>
        ''' Adds no route for the UI pages, unlike Swashbuckle; the settings are only stored under a
        ''' property key.
        ''' </summary>
        Public Sub EnableSwaggerUi(Optional configure As Action(Of SwaggerUiConfig) = Nothing)
            Dim uiConfig As New SwaggerUiConfig
            configure?.Invoke(uiConfig)
            _HttpConfig.Properties("swagger.UiConfig") = uiConfig
        End Sub

    End Class

    Public Class SwaggerDocsConfig

        Public ReadOnly Property Version As String
        Public ReadOnly Property Info As InfoBuilder
        Public ReadOnly Property RootUrlResolver As Func(Of HttpRequestMessage, String)
        Public ReadOnly Property ApiKeySchemes As New List(Of ApiKeySchemeBuilder)
        Public ReadOnly Property IsPrettyPrinted As Boolean
        Public ReadOnly Property EnumsAsStrings As Boolean
        Public ReadOnly Property XmlCommentsFiles As New List(Of String)

        Public Function SingleApiVersion(version As String, title As String) As InfoBuilder
            _Version = version
            _Info = New InfoBuilder(version, title)
            Return _Info
        End Function

        Public Sub RootUrl(rootUrlResolver As Func(Of HttpRequestMessage, String))
            _RootUrlResolver = rootUrlResolver
        End Sub

        Public Function ApiKey(name As String) As ApiKeySchemeBuilder
            Dim scheme As New ApiKeySchemeBuilder(name)
            ApiKeySchemes.Add(scheme)
            Return scheme
        End Function

        Public Sub PrettyPrint()
            _IsPrettyPrinted = True
        End Sub

        ''' <summary>
        ''' camelCase is ignored here, while Swashbuckle writes enum names in camel case when it is
        ''' true.
        ''' </summary>
        Public Sub DescribeAllEnumsAsStrings(Optional camelCase As Boolean = False)
            _EnumsAsStrings = True
        End Sub

        Public Sub IncludeXmlComments(filePath As String)
            XmlCommentsFiles.Add(filePath)
        End Sub

    End Class

    Public Class InfoBuilder

        Public ReadOnly Property Version As String
        Public ReadOnly Property Title As String
        Public Property DescriptionText As String

        Public Sub New(version As String, title As String)
            Me.Version = version
            Me.Title = title
        End Sub

        Public Function Description(text As String) As InfoBuilder
            DescriptionText = text
            Return Me
        End Function

    End Class

    Public Class ApiKeySchemeBuilder

        Public Property KeyName As String
        Public Property DescriptionText As String
        Public Property Location As String

        Public Sub New(name As String)
            KeyName = name
        End Sub

        Public Function Description(text As String) As ApiKeySchemeBuilder
            DescriptionText = text
            Return Me
        End Function

        Public Function Name(keyName As String) As ApiKeySchemeBuilder
            Me.KeyName = keyName
            Return Me
        End Function

        Public Function [In](location As String) As ApiKeySchemeBuilder
            Me.Location = location
            Return Me
        End Function

    End Class

    Public Class SwaggerUiConfig

        Public ReadOnly Property ValidatorDisabled As Boolean
        Public ReadOnly Property ApiKeyName As String
        Public ReadOnly Property ApiKeyIn As String

        Public Sub DisableValidator()
            _ValidatorDisabled = True
        End Sub

        Public Sub EnableApiKeySupport(name As String, apiKeyIn As String)
            _ApiKeyName = name
            _ApiKeyIn = apiKeyIn
        End Sub

    End Class

End Namespace
