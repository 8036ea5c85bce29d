''' <summary>
''' Pairs an integer priority reference with text to match, and raises PropertyChanged when either
''' changes so bound views can update. PriorityReference raises the event only when the new value
''' differs from the stored one. TextToMatch also raises on a differing value, but raises on every
''' set while the stored text is Nothing, even when Nothing is assigned again. Setting a non-empty
''' text to Nothing counts as a change.
''' </summary>
Public Class NewsPriorityCode
    Implements ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler _
Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    Private _PriorityReference As Integer
    Public Property PriorityReference As Integer
        Get
            Return Me._PriorityReference
        End Get
        Set(value As Integer)
            If Not Me._PriorityReference.Equals(value) Then
                Me._PriorityReference = value
                NotifyPropertyChanged("PriorityReference")
            End If
        End Set
    End Property

    Private _TextToMatch As String
    Public Property TextToMatch As String
        Get
            Return Me._TextToMatch
        End Get
        Set(value As String)
            If Me._TextToMatch Is Nothing OrElse Not Me._TextToMatch.Equals(value) Then
                Me._TextToMatch = value
                NotifyPropertyChanged("TextToMatch")
            End If
        End Set
    End Property


End Class
