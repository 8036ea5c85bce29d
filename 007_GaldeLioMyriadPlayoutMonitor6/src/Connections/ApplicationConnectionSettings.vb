' Holds the connection settings for one remote application: a host name, an API key, an
' application type and an enabled flag. Each setter raises PropertyChanged only when the value
' actually changes, so bound views refresh without redundant events. The application type chooses
' the API location. GetApplicationBaseApiUrl builds a full URL from scheme, host, port and path,
' and GetApplicationApiUrlSuffix returns just the path part for the same type. Both return an
' empty string for any type they do not list.
Imports System.ComponentModel
Imports GaldeLio.MyriadRemote6.Core

Namespace Connections
Public Class ApplicationConnectionSettings
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Each setter below passes its own property name, so listeners can tell which value changed.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Assigns through the properties rather than the fields, so a value that differs from the
    ''' default raises PropertyChanged, even though no listener can be attached yet.
    ''' </summary>
    Public Sub New(applicationType As ApplicationTypeEnum, networkName As String)
        Me.ApplicationType = applicationType
        Me.NetworkName = networkName
    End Sub


    Private _NetworkName As String = "localhost"
    Public Property NetworkName As String
        Get
            Return _NetworkName
        End Get
        Set(value As String)
            ' While the field is Nothing, any assignment stores and notifies, even an assignment
            ' of Nothing. Otherwise a string that is equal under ordinal, case-sensitive
            ' comparison is ignored.
            If (_NetworkName Is Nothing) OrElse (Not _NetworkName.Equals(value)) Then
                _NetworkName = value
                NotifyPropertyChanged("NetworkName")
            End If
        End Set
    End Property
    Public Function GetApplicationBaseApiUrl() As String
        Dim result As String

        Select Case Me.ApplicationType
            Case ApplicationTypeEnum.Playout
                result = $"http://{Me.NetworkName}:9180/BrMyriadPlayout/v6/api/"
            Case ApplicationTypeEnum.PlayoutDaemon
                result = $"http://{Me.NetworkName}:9180/BrMyriadPlayoutEngine/v6/api/"
                Exit Select
            Case ApplicationTypeEnum.RES
                result = $"https://{Me.NetworkName}:6947/BrMyriadRES/v6/api/"
                Exit Select
            Case ApplicationTypeEnum.ManagementService
                result = $"http://{Me.NetworkName}:9180/BrMyriadPlayoutManagement/v6/api/"
                Exit Select
            Case Else
                result = ""
        End Select

        Return result
    End Function
    ''' <summary>
    ''' Returns the same path segments as GetApplicationBaseApiUrl, without scheme, host or port. A
    ''' change to a path in one method has to be made in the other as well.
    ''' </summary>
    Public Function GetApplicationApiUrlSuffix() As String
        Dim result As String

        Select Case Me.ApplicationType
            Case ApplicationTypeEnum.Playout
                result = $"BrMyriadPlayout/v6/api/"
                Exit Select
            Case ApplicationTypeEnum.PlayoutDaemon
                result = $"BrMyriadPlayoutEngine/v6/api/"
                Exit Select
            Case ApplicationTypeEnum.RES
                result = $"BrMyriadRES/v6/api/"
                Exit Select
            Case ApplicationTypeEnum.ManagementService
                result = $"BrMyriadPlayoutManagement/v6/api/"
                Exit Select
            Case Else
                result = ""
        End Select

        Return result
    End Function
    Private _XApiKey As String
    Public Property XApiKey As String
        Get
            Return _XApiKey
        End Get
        Set(value As String)
            If (_XApiKey Is Nothing) OrElse (Not _XApiKey.Equals(value)) Then
                _XApiKey = value
                NotifyPropertyChanged("XApiKey")
            End If
        End Set
    End Property

    Private _ApplicationType As ApplicationTypeEnum
    Public Property ApplicationType As ApplicationTypeEnum
        Get
            Return _ApplicationType
        End Get
        Set(value As ApplicationTypeEnum)
            If Not _ApplicationType.Equals(value) Then
                _ApplicationType = value
                NotifyPropertyChanged("ApplicationType")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts enabled; the setter notifies only on a real change.
    ''' </summary>
    Private _IsEnabled As Boolean = True
    Public Property IsEnabled As Boolean
        Get
            Return _IsEnabled
        End Get
        Set(value As Boolean)
            If Not _IsEnabled.Equals(value) Then
                _IsEnabled = value
                NotifyPropertyChanged("IsEnabled")
            End If
        End Set
    End Property
End Class
End Namespace
