' Stand-in for WPF's PresentationFramework under Mono (see Application.vb): the application's resource
' dictionaries, which part 009's news icon export reads when part 005 starts. The members have WPF's
' shapes; a program without XAML resources has an empty dictionary with no merged dictionaries.
Imports System.Collections.ObjectModel

Namespace System.Windows

    Partial Public Class Application

        Public Property Resources As New ResourceDictionary

    End Class

    ''' <summary>A dictionary of resources by key, and the dictionaries merged into it.</summary>
    Public Class ResourceDictionary

        Private ReadOnly _Items As New Dictionary(Of Object, Object)

        Public ReadOnly Property MergedDictionaries As New Collection(Of ResourceDictionary)

        Public Property Source As Uri

        Public ReadOnly Property Keys As ICollection
            Get
                Return _Items.Keys
            End Get
        End Property

        Default Public Property Item(key As Object) As Object
            Get
                Dim value As Object = Nothing
                Return If(_Items.TryGetValue(key, value), value, Nothing)
            End Get
            Set(value As Object)
                _Items(key) = value
            End Set
        End Property

    End Class

End Namespace
