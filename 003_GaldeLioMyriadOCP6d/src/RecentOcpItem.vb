' A bindable record of one entry in a recent-items list, holding text fields and a kind from
' ItemTypeEnum. Each property setter stores the value and raises PropertyChanged with the
' property's name only when the value differs, so bound views refresh only on real changes.
Imports System.ComponentModel

Public Class RecentOcpItem
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The name passed must match the property exactly, or bindings will not react.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' The member order sets the integer values, with Previous as 0, so reordering changes any
    ''' stored or compared number.
    ''' </summary>
    Public Enum ItemTypeEnum
        Previous
        Current
        [Next]
        Presenter
        Social
    End Enum

    ''' <summary>
    ''' Leaves every string Nothing and ItemType at Previous, the enum's zero value.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Each assignment goes through its setter, but the events fire before any handler can be
    ''' attached, so none are observed.
    ''' </summary>
    Public Sub New(item As String, index As String, description As String, mediaId As String, info As String, itemType As ItemTypeEnum)
        Me.Item = item
        Me.Index = index
        Me.Description = description
        Me.MediaId = mediaId
        Me.Information = info
        Me.ItemType = itemType
    End Sub

    Private _ItemType As ItemTypeEnum

    Public Property ItemType As ItemTypeEnum
        Get
            Return _ItemType
        End Get
        Set(value As ItemTypeEnum)
            ' Assigning the kind already held does nothing.
            If Not _ItemType.Equals(value) Then
                _ItemType = value
                NotifyPropertyChanged("ItemType")
            End If
        End Set
    End Property

    Private _Item As String
    Public Property Item As String
        Get
            Return _Item
        End Get
        Set(value As String)
            ' While the stored value is Nothing, every assignment raises the event, even Nothing
            ' again. After that, Equals compares ordinally and case-sensitively, so any different
            ' string, or Nothing, notifies.
            If _Item Is Nothing OrElse Not _Item.Equals(value) Then
                _Item = value
                NotifyPropertyChanged("Item")
            End If
        End Set
    End Property

    Private _Description As String
    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(value As String)
            If _Description Is Nothing OrElse Not _Description.Equals(value) Then
                _Description = value
                NotifyPropertyChanged("Description")
            End If
        End Set
    End Property

    Private _Index As String
    Public Property Index As String
        Get
            Return _Index
        End Get
        Set(value As String)
            ' Index is kept as text, so 01 and 1 count as different values and both notify.
            If _Index Is Nothing OrElse Not _Index.Equals(value) Then
                _Index = value
                NotifyPropertyChanged("Index")
            End If
        End Set
    End Property

    Private _MediaId As String
    Public Property MediaId As String
        Get
            Return _MediaId
        End Get
        Set(value As String)
            ' A change in case alone, e.g. abc to ABC, counts as a change and notifies.
            If _MediaId Is Nothing OrElse Not _MediaId.Equals(value) Then
                _MediaId = value
                NotifyPropertyChanged("MediaId")
            End If
        End Set
    End Property

    Private _Information As String
    Public Property Information As String
        Get
            Return _Information
        End Get
        Set(value As String)
            ' Follows the same rule as Item: the first assignment always notifies, and later ones
            ' notify only on a differing value.
            If _Information Is Nothing OrElse Not _Information.Equals(value) Then
                _Information = value
                NotifyPropertyChanged("Information")
            End If
        End Set
    End Property

End Class
