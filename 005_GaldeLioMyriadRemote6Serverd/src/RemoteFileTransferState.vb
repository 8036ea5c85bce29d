' Holds the observable state of one media file transfer: a request identifier, a status, the
' transfer object, the media item id with its title, and an integer progress value. Every setter
' except RequestGuid's compares with the stored value and raises PropertyChanged only when it
' differs, so listeners get one event per real change. Setting MediaId also looks up the item's
' file title through MyriadMedia and stores it through MediaTitle, keeping the two in step.
Imports System.ComponentModel
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadRemote6.Core

Public Class RemoteFileTransferState

    Implements INotifyPropertyChanged

#Region "DECLARATIONS"

    Public Enum StatusEnum
        Queued
        Transferring
        Converting
        Importing
        Completed
        Failed
    End Enum

    Public Enum DirectionEnum
        Upload
        Download
    End Enum

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The name is passed as a literal string by each setter, so it has to match the property name
    ''' exactly for bound listeners to react.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

#Region "PROPERTIES"

    Dim _RequestGuid As Guid
    ''' <summary>
    ''' RequestGuid raises no PropertyChanged event, so listeners are never told when it changes.
    ''' </summary>
    Public Property RequestGuid As Guid
        Get
            Return _RequestGuid
        End Get
        Set(value As Guid)
            _RequestGuid = value
        End Set
    End Property

    Dim _Status As StatusEnum
    Public Property Status As StatusEnum
        Get
            Return _Status
        End Get
        Set(value As StatusEnum)
            ' A new instance starts as Queued, the enum's zero value, so setting Queued first
            ' raises nothing, while setting Transferring then raises one event.
            If (Not _Status.Equals(value)) Then
                _Status = value
                NotifyPropertyChanged("Status")
            End If
        End Set
    End Property

    Dim _Transfer As IMediaFileTransfer
    Public Property Transfer As IMediaFileTransfer
        Get
            Return _Transfer
        End Get
        Set(value As IMediaFileTransfer)
            ' While no transfer is stored, any assignment, even Nothing, raises the event; after
            ' that, Equals on the stored object decides.
            If (_Transfer Is Nothing OrElse Not _Transfer.Equals(value)) Then
                _Transfer = value
                NotifyPropertyChanged("Transfer")
            End If
        End Set
    End Property

    Dim _MediaId As Integer
    Public Property MediaId As Integer
        Get
            Return _MediaId
        End Get
        Set(value As Integer)
            If (Not _MediaId.Equals(value)) Then
                _MediaId = value
                ' _MediaId already holds the new id, so the lookup uses it and listeners see
                ' MediaTitle change before MediaId; since the id starts at 0, assigning 0 to a new
                ' instance does no lookup.
                MediaTitle = MyriadMedia.GetMediaItemFileTitle(MediaId)
                NotifyPropertyChanged("MediaId")
            End If
        End Set
    End Property

    Dim _MediaTitle As String
    Public Property MediaTitle As String
        Get
            Return _MediaTitle
        End Get
        Set(value As String)
            ' While the title is Nothing, every assignment notifies, including another Nothing.
            If (_MediaTitle Is Nothing OrElse Not _MediaTitle.Equals(value)) Then
                _MediaTitle = value
                NotifyPropertyChanged("MediaTitle")
            End If
        End Set
    End Property

    Dim _Progress As Integer
    Public Property Progress As Integer
        Get
            Return _Progress
        End Get
        Set(value As Integer)
            ' No range is enforced, so any Integer is stored and reported.
            If (Not _Progress.Equals(value)) Then
                _Progress = value
                NotifyPropertyChanged("Progress")
            End If
        End Set
    End Property

#End Region

End Class
