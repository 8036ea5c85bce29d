' Status payloads for three applications, each extending ApplicationStatusBase and serialised to
' JSON with Newtonsoft. Each type has a parameterless constructor. Each also has constructors that
' hand an exception, or a message and an exception, to the base class to build a failure status.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6.MediaEngine
Imports GaldeLio.MyriadCore6.Connections.Responses
Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters

Public Class MyriadPlayoutApplicationStatus
  Inherits ApplicationStatusBase

  ''' <summary>
  ''' StringEnumConverter writes and reads the enum by name rather than by number. EnumDataType lets
  ''' DataAnnotations validation reject values the enum does not define.
  ''' </summary>
  <EnumDataType(GetType(PlayerTypeEnum)), JsonConverter(GetType(StringEnumConverter))>
  Public Property MediaEngineType As PlayerTypeEnum

  <EnumDataType(GetType(ConnectionStateEnum)), JsonConverter(GetType(StringEnumConverter))>
  Public Property RemoteMediaEngineConnectionState As ConnectionStateEnum

  ''' <summary>
  ''' Starts as an empty list, so stations can be added to a new status without a null check.
  ''' </summary>
  Public Property Stations As New List(Of StationStatus)

  Public Property SupportExpiryStatus As String

  Public Sub New()
  End Sub

  Public Sub New(ex As Exception)
    MyBase.New(ex)
  End Sub

  Public Sub New(failMessage As String, ex As Exception)
    MyBase.New(failMessage, ex)
  End Sub


  ''' <summary>
  ''' One entry in Stations per station, holding that station's on-air and QAE state.
  ''' </summary>
  Public Class StationStatus

    Public Property StationName As String

    Public Property StationId As Integer

    <EnumDataType(GetType(MyriadDatabaseCore6.OnAirControl.StatusEnum)), JsonConverter(GetType(StringEnumConverter))>
    Public Property OnAirStatus As MyriadDatabaseCore6.OnAirControl.StatusEnum

    ''' <summary>
    ''' Current Mode of the OnAir QAE
    ''' </summary>
    <EnumDataType(GetType(MyriadDatabaseCore6.DbCoreShared.QaeModeEnum)), JsonConverter(GetType(StringEnumConverter))>
    Public Property QaeCurrentMode As MyriadDatabaseCore6.DbCoreShared.QaeModeEnum
    Public Property QaeCurrentItemInformation As String
    ''' <summary>
    ''' Nullable, so a status can carry no start time.
    ''' </summary>
    Public Property QaeCurrentItemStartTimeUtc As DateTime?

    ''' <summary>
    ''' Has the QAE lost its connection to the Database - will keep editing and retry periodically
    ''' </summary>
    ''' <returns></returns>
    Public Property QaeHasDatabaseConnectionIssue As Boolean
  End Class

End Class

Public Class MyriadManagementServiceApplicationStatus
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

Public Class MyriadResApplicationStatus
  Inherits ApplicationStatusBase

  Public Property CurrentConnectionsCount As Integer
  Public Property CurrentNewsConnectionsCount As Integer

  Public Sub New()
  End Sub

  Public Sub New(ex As Exception)
    MyBase.New(ex)
  End Sub

  Public Sub New(failMessage As String, ex As Exception)
    MyBase.New(failMessage, ex)
  End Sub

End Class
