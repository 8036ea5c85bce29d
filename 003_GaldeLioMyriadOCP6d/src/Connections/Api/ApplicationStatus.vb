Imports System.ComponentModel.DataAnnotations
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadCore6.Ocp.Station
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters

Namespace Connections.Api


Partial Public Class ApplicationController
    Inherits ApiController

    Partial Class ApplicationStatus
        Inherits ApplicationStatusBase

        ''' <summary>
        ''' Status of each ocpStation
        ''' </summary>
        Public Property Stations As New List(Of OCPStationStatus)

        ''' <summary>
        ''' Used on the success path. Stations starts as an empty list, so a status with no stations
        ''' serialises as an empty array rather than null.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' The failure constructors hand the exception to the base class and leave Stations empty.
        ''' </summary>
        Public Sub New(ex As Exception)
            MyBase.New(ex)
        End Sub

        Public Sub New(failMessage As String, ex As Exception)
            MyBase.New(failMessage, ex)
        End Sub

        ''' <summary>
        ''' One entry per OCP station, filled in by GetStatus.
        ''' </summary>
        Public Class OCPStationStatus
            Public Property StationName As String
            Public Property StationId As Integer
            Public Property Reference As String

            ''' <summary>
            ''' Indicates whether the OCP on this app is actively controlling its Controller
            ''' </summary>
            ''' <returns></returns>
            <JsonConverter(GetType(StringEnumConverter))>
            <EnumDataType(GetType(OcpStationRunningStatusEnum))>
            Public Property StationStatus As OcpStationRunningStatusEnum

            ''' <summary>
            ''' Serialised by name rather than number, so clients do not depend on the enum's
            ''' integer values.
            ''' </summary>
            <JsonConverter(GetType(StringEnumConverter))>
            <EnumDataType(GetType(OcpStationOutputsStatusEnum))>
            Public Property AggregateStatus As OcpStationOutputsStatusEnum


            ''' <summary>
            ''' The Controller that is driven/played by this ocpStation 
            ''' </summary>
            ''' <returns></returns>
            Public Property Controller As LocationInfo

            ''' <summary>
            ''' The MediaEngine ConnectionId of the connection from the Controller. Only relevant if
            ''' this ocpStation is controlling the Controller.
            ''' </summary>
            ''' <returns></returns>
            Public Property ControllerConnectionId As String


        End Class


    End Class

End Class

End Namespace
