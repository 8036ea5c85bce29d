' Wraps a TwitterRssInfo for display and turns its numeric Category and Priority into objects
' looked up in a NewsDatabase. It listens to the wrapped model through WithEvents and repeats the
' lookup when the model's Category or Priority changes. It passes every model notification on to
' its own listeners.
Imports System.ComponentModel
Imports GaldeLio.MyriadDatabaseCore6

Namespace Capture
<DebuggerDisplay("{Model.Reference} : {Model.SourceUri}")>
Public Class TwitterRssInfoViewModel
  Implements INotifyPropertyChanged

#Region "Notification Events"
  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub
#End Region

  ''' <summary>
  ''' NewsDatabase is assigned before Model because the Model setter looks up the category and
  ''' priority through it.
  ''' </summary>
  Public Sub New(item As TwitterRssInfo, newsDatabase As Database.NewsDatabase)
    Me.NewsDatabase = newsDatabase
    Model = item

    UpdateCategory()
    UpdatePriority()
  End Sub

#Region "Category/Priority"
  Private Sub UpdateCategory()
    Category = NewsDatabase.GetCategoryByReference(_Model.Category)
  End Sub

  Private Sub UpdatePriority()
    Priority = NewsDatabase.GetPriorityFromId(_Model.Priority)
  End Sub
#End Region

#Region "PropertyChanged handler"
  Private WithEvents _Model As TwitterRssInfo

  ''' <summary>
  ''' The lookup runs before re-raising, so the view model's refreshed Category or Priority
  ''' notification arrives before the forwarded one. The forwarded event keeps the model as sender,
  ''' so handlers receive the TwitterRssInfo rather than this view model.
  ''' </summary>
  Private Sub _Model_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _Model.PropertyChanged
    If e.PropertyName = NameOf(TwitterRssInfo.Category) Then
      UpdateCategory()

    ElseIf e.PropertyName = NameOf(TwitterRssInfo.Priority) Then
      UpdatePriority()

    End If

    ' Re-raise event
    RaiseEvent PropertyChanged(sender, e)
  End Sub
#End Region

#Region "Properties"
  Public Property Model As TwitterRssInfo
    Get
      Return _Model
    End Get
    Set(value As TwitterRssInfo)
      ' Because _Model is declared WithEvents, assigning it detaches the handler from the old
      ' model and attaches it to the new one.
      If _Model Is Nothing OrElse _Model.Equals(value) = False Then
        _Model = value
        If _Model IsNot Nothing Then
          UpdateCategory()
          UpdatePriority()
        End If
        ' A Nothing property name tells binding clients that every property may have changed,
        ' which covers the swapped model and both lookups at once.
        NotifyPropertyChanged(Nothing)
      End If
    End Set
  End Property

  Private _NewsDatabase As Database.NewsDatabase
  Public Property NewsDatabase As Database.NewsDatabase
    Get
      Return _NewsDatabase
    End Get
    Set(value As Database.NewsDatabase)
      If _NewsDatabase Is Nothing OrElse _NewsDatabase.Equals(value) = False Then
        _NewsDatabase = value
        NotifyPropertyChanged("NewsDatabase")
      End If
    End Set
  End Property

  Private _categoryName As News.Database.Category
  Public Property Category As News.Database.Category
    Get
      Return _categoryName
    End Get
    Set(value As News.Database.Category)
      If _categoryName Is Nothing OrElse _categoryName.Equals(value) = False Then
        _categoryName = value
        NotifyPropertyChanged("Category")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Holds the priority lookup result, which is typed as a Category object.
  ''' </summary>
  Private _priority As News.Database.Category
  Public Property Priority As News.Database.Category
    Get
      Return _priority
    End Get
    Set(value As News.Database.Category)
      If _priority Is Nothing OrElse _priority.Equals(value) = False Then
        _priority = value
        NotifyPropertyChanged("Priority")
      End If
    End Set
  End Property
#End Region

End Class
End Namespace
