Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.CoreClasses
Imports GaldeLio.Localisation

Namespace Connections.Api

    ''' <summary>
    ''' Answers GET requests routed as api/Application/{action}. Each action builds a new result
    ''' object per call. GetProfileName and GetSettings read the service's shared static settings
    ''' rather than any request data.
    ''' </summary>
    Public Class ApplicationController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' If filling the properties throws, GetStatus does not return an HTTP error. It returns a
        ''' status that carries the localised failure text and the exception.
        ''' </summary>
        <HttpGet()>
        Public Function GetStatus() As ApplicationStatus
            Try
                Dim result = New ApplicationStatus
                result.InitialiseProperties()
                Return result
            Catch ex As Exception
                Return New ApplicationStatus(My.Resources.GeneralResources.CouldNotReadApplicationStatusText, ex)
            End Try
        End Function

        <HttpGet()>
        Public Function GetVersion() As ObjectResult(Of ApplicationVersion)
            Try
                ' The file version data comes from the running assembly's file on disk.
                ' ProductVersion holds the informational version, while AssemblyVersion comes from
                ' assembly metadata, so the three values can differ.
                Dim info = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)

                Dim result = New ApplicationVersion
                result.AssemblyVersion = My.Application.Info.Version
                result.InformationVersion = info.ProductVersion
                result.FileVersion = info.FileVersion

                Return New ObjectResult(Of ApplicationVersion)(result)
            Catch ex As Exception
                ' After the error is reported, Nothing is returned, so the client gets an empty
                ' body instead of a version object.
                ___BRDebug.ReportError("failed to return version", ex, True)
                Return Nothing
            End Try
        End Function

        <HttpGet()>
        Public Function GetProfileName() As StringResult
            ' Because of the null-conditional operator, a missing SharedSettings makes the result
            ' wrap Nothing instead of throwing.
            Dim result = ManagementService6.SharedSettings?.ProfileName

            Return New StringResult(result)
        End Function

        <HttpGet()>
        Public Function GetSettings() As ManagementServiceSettingsInfo
            ' Copies only the manual-start flag, which is the same flag StartMyriadTask checks
            ' before it triggers a task.
            Dim result = New ManagementServiceSettingsInfo() With {
                .EnableManualMyriadTaskStart = ManagementService6.ServiceSettings.EnableManualMyriadTaskStart
            }

            Return result
        End Function

        ''' <summary>
        ''' The constructors only pass failure details on to ApplicationStatusBase. The
        ''' parameterless one marks success, and GetStatus then fills it through
        ''' InitialiseProperties.
        ''' </summary>
        Public Class ApplicationStatus
            Inherits ApplicationStatusBase

            Public Sub New()
            End Sub

            Public Sub New(ex As Exception)
                MyBase.New(ex)
            End Sub

            Public Sub New(failMessage As String, ex As Exception)
                MyBase.New(failMessage, ex)
            End Sub


        End Class

    End Class

End Namespace
