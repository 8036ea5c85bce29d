' Describes one Twitter or RSS feed source to capture, with bindable properties, plus a comparer
' that treats two feeds as the same when their SourceUri values match without regard to case.
' Setters raise PropertyChanged only on a real change. The ones holding user-configured values
' (SourceUri, Category, Priority, CaptureImages) go through NotifyEditedPropertyChanged and so
' also set IsEdited. Bookkeeping values such as Reference, FeedType, LastValue and the two dates
' do not set IsEdited. The date setters also notify their matching local-time text properties, so
' bound displays refresh together with the raw value.
Imports System.ComponentModel

Namespace Capture
''' <summary>
''' Suits Distinct, HashSet or Dictionary for removing duplicate feeds. For example, two URIs that
''' differ only in letter case compare equal and hash to the same value.
''' </summary>
Public Class TwitterRssInfoSourceComparer
  Implements IEqualityComparer(Of TwitterRssInfo)

  Public Function Equals(ByVal x As TwitterRssInfo, ByVal y As TwitterRssInfo) As Boolean Implements IEqualityComparer(Of TwitterRssInfo).Equals
    ' Two Nothing items are equal, and exactly one Nothing makes them unequal. Otherwise only
    ' SourceUri is compared, using invariant culture and ignoring case.
    If x Is Nothing AndAlso y Is Nothing Then
      Return True

    ElseIf x Is Nothing Or y Is Nothing Then
      Return False

    Else
      Return String.Equals(x?.SourceUri, y?.SourceUri, StringComparison.InvariantCultureIgnoreCase)

    End If
  End Function

  Public Overloads Function GetHashCode(ByVal obj As TwitterRssInfo) As Integer Implements IEqualityComparer(Of TwitterRssInfo).GetHashCode
    If obj?.SourceUri IsNot Nothing Then
      ' Hashing with the same case-insensitive invariant comparer keeps URIs that differ only in
      ' case in the same hash bucket. A Nothing item or URI hashes to 0.
      Return StringComparer.InvariantCultureIgnoreCase.GetHashCode(obj.SourceUri)
    Else
      Return 0
    End If
  End Function
End Class

<DebuggerDisplay("ID {Reference} : {SourceUri}")>
Public Class TwitterRssInfo
  Implements INotifyPropertyChanged

  ''' <summary>
  ''' Members start at 1. A new instance's FeedType field therefore defaults to 0, which is neither
  ''' Twitter nor Rss until it is assigned.
  ''' </summary>
  Public Enum FeedTypeEnum
    Twitter = 1
    Rss = 2
  End Enum

#Region "Notification Events"
  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub

  Protected Friend Sub NotifyEditedPropertyChanged(ByVal propName As String)
    IsEdited = True
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub
#End Region

  Public Overloads Function GetHashCode(ByVal obj As TwitterRssInfo) As Integer
    Return obj.SourceUri.GetHashCode()
  End Function

#Region "Properties"
  Private _Reference As Integer
  Public Property Reference As Integer
    Get
      Return _Reference
    End Get
    Set(value As Integer)
      If _Reference.Equals(value) = False Then
        _Reference = value
        NotifyPropertyChanged("Reference")
      End If
    End Set
  End Property

  Private _FeedType As FeedTypeEnum
  Public Property FeedType As FeedTypeEnum
    Get
      Return _FeedType
    End Get
    Set(value As FeedTypeEnum)
      If _FeedType.Equals(value) = False Then
        _FeedType = value
        NotifyPropertyChanged("FeedType")
      End If
    End Set
  End Property

  Private _SourceUri As String = ""
  Public Property SourceUri As String
    Get
      Return _SourceUri
    End Get
    Set(value As String)
      ' A Nothing stored value makes any assignment count as a change. This comparison is
      ' case-sensitive, unlike the comparer above, so a change in letter case alone marks the item
      ' as edited even though the comparer still treats it as the same feed.
      If _SourceUri Is Nothing OrElse _SourceUri.Equals(value) = False Then
        _SourceUri = value
        NotifyEditedPropertyChanged("SourceUri")
      End If
    End Set
  End Property

  Private _IsEdited As Boolean
  Public Property IsEdited As Boolean
    Get
      Return _IsEdited
    End Get
    Set(value As Boolean)
      If _IsEdited.Equals(value) = False Then
        _IsEdited = value
        NotifyPropertyChanged("IsEdited")
      End If
    End Set
  End Property

  Private _LastRetrievalDateUtc As Date?
  Public Property LastRetrievalDateUtc As Date?
    Get
      Return _LastRetrievalDateUtc
    End Get
    Set(value As Date?)
      ' While no date is stored, any assignment, including Nothing, raises both notifications.
      ' Once a date is stored, Nullable equality decides, so assigning the same instant again
      ' raises nothing.
      If _LastRetrievalDateUtc.HasValue = False OrElse _LastRetrievalDateUtc.Equals(value) = False Then
        _LastRetrievalDateUtc = value
        NotifyPropertyChanged("LastRetrievalDateUtc")
        NotifyPropertyChanged("LastRetrievalDateLocalText")
      End If
    End Set
  End Property

  Public ReadOnly Property LastRetrievalDateLocalText As String
    Get
      ' Nothing and Date.MinValue both display as the localised never text. Any other value is
      ' converted from UTC to local time and then given the fixed year-month-day hour-minute
      ' format.
      If _LastRetrievalDateUtc.HasValue AndAlso _LastRetrievalDateUtc > Date.MinValue Then
        Return _LastRetrievalDateUtc.Value.ToLocalTime.ToFixedFormat(DateFormatEnum.dfYYYYMMDDHHMM)
      Else
        Return Localisation.My.Resources.GeneralResources.NeverText
      End If
    End Get
  End Property

  Private _LastCheckedDateUtc As Date?
  Public Property LastCheckedDateUtc As Date?
    Get
      Return _LastCheckedDateUtc
    End Get
    Set(value As Date?)
      If _LastCheckedDateUtc.HasValue = False OrElse _LastCheckedDateUtc.Equals(value) = False Then
        _LastCheckedDateUtc = value
        NotifyPropertyChanged("LastCheckedDateUtc")
        NotifyPropertyChanged("LastCheckedDateLocalText")
      End If
    End Set
  End Property

  Public ReadOnly Property LastCheckedDateLocalText As String
    Get
      If _LastCheckedDateUtc.HasValue AndAlso _LastCheckedDateUtc > Date.MinValue Then
        Return _LastCheckedDateUtc.Value.ToLocalTime.ToFixedFormat(DateFormatEnum.dfYYYYMMDDHHMM)
      Else
        Return Localisation.My.Resources.GeneralResources.NeverText
      End If
    End Get
  End Property

  Private _Category As Integer
  Public Property Category As Integer
    Get
      Return _Category
    End Get
    Set(value As Integer)
      If _Category.Equals(value) = False Then
        _Category = value
        NotifyEditedPropertyChanged("Category")
      End If
    End Set
  End Property

  Private _Priority As Integer
  Public Property Priority As Integer
    Get
      Return _Priority
    End Get
    Set(value As Integer)
      If _Priority.Equals(value) = False Then
        _Priority = value
        NotifyEditedPropertyChanged("Priority")
      End If
    End Set
  End Property

  Private _LastValue As String
  Public Property LastValue As String
    Get
      Return _LastValue
    End Get
    Set(value As String)
      ' The field starts as Nothing, so the first assignment always notifies. Like Reference, this
      ' value never sets IsEdited.
      If _LastValue Is Nothing OrElse _LastValue.Equals(value) = False Then
        _LastValue = value
        NotifyPropertyChanged("LastValue")
      End If
    End Set
  End Property

  ''' <summary>
  ''' New items capture images unless this is turned off.
  ''' </summary>
  Private _CaptureImages As Boolean = True
  Public Property CaptureImages As Boolean
    Get
      Return _CaptureImages
    End Get
    Set(value As Boolean)
      If _CaptureImages.Equals(value) = False Then
        _CaptureImages = value
        NotifyEditedPropertyChanged("CaptureImages")
      End If
    End Set
  End Property
#End Region

End Class
End Namespace
