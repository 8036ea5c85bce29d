' Stand-in for the maker's GaldeLio.Common6 library, which no registry serves: the general types
' part 001 (the playout engine daemon) uses. Plain data: a dictionary that tells its watchers of
' changes, the view-tile interface windows implement, and a marker attribute for texts not to translate.
Imports System.Collections.Specialized

Namespace GaldeLio.Common6

    ''' <summary>A dictionary that raises CollectionChanged (Reset) whenever it changes.</summary>
    Public Class ObservableDictionary(Of TKey, TValue)
        Inherits Dictionary(Of TKey, TValue)
        Implements INotifyCollectionChanged

        Public Event CollectionChanged As NotifyCollectionChangedEventHandler Implements INotifyCollectionChanged.CollectionChanged

        Public Shadows Sub Add(key As TKey, value As TValue)
            MyBase.Add(key, value)
            RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
        End Sub

        Public Shadows Function Remove(key As TKey) As Boolean
            Dim removed = MyBase.Remove(key)
            If removed Then RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
            Return removed
        End Function

        Public Shadows Sub Clear()
            MyBase.Clear()
            RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
        End Sub

    End Class

    ''' <summary>A window (view tile) of a Myriad application.</summary>
    Public Interface IViewTile
        ReadOnly Property StationId As Integer
    End Interface

    ''' <summary>Marks a member whose texts are not to be translated.</summary>
    <AttributeUsage(AttributeTargets.All)>
    Public Class NotLocalizableAttribute
        Inherits Attribute
    End Class

End Namespace
