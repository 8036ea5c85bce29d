' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the log
' item's information values as parts 001, 003 and 005 use them -- indexed (reading past the end gives
' 0 or "", writing past the end extends the list), enumerated, and cleared with Nothing -- and the
' item members part 005's engine clears before it sends an item. Plain data; the values travel (JSON,
' XML) as InformationValues and InformationStrings.
Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class LogItem

        ''' <summary>The numeric information values (InformationValues), indexed from 0.</summary>
        <Newtonsoft.Json.JsonIgnore>
        Public Property Information As LogItemValues(Of Integer)
            Get
                Return New LogItemValues(Of Integer)(InformationValues, 0)
            End Get
            Set(value As LogItemValues(Of Integer))
                InformationValues = If(value?.Values, New List(Of Integer))
            End Set
        End Property

        ''' <summary>The information lines (InformationStrings), indexed from 0.</summary>
        <Newtonsoft.Json.JsonIgnore>
        Public Property InformationString As LogItemValues(Of String)
            Get
                Return New LogItemValues(Of String)(InformationStrings, "")
            End Get
            Set(value As LogItemValues(Of String))
                InformationStrings = If(value?.Values, New List(Of String))
            End Set
        End Property

        Public Property AutoTrimPlayRate As Double
        Public Property EndTriggers As List(Of Object)

    End Class

    ''' <summary>A view of a log item's value list: reads past the end give the empty value, writes past the end extend it.</summary>
    Public Class LogItemValues(Of T)
        Implements IEnumerable(Of T)

        Public ReadOnly Property Values As List(Of T)
        Private ReadOnly _Empty As T

        Public Sub New(values As List(Of T), empty As T)
            Me.Values = values
            _Empty = empty
        End Sub

        Default Public Property Item(index As Integer) As T
            Get
                Return If(index >= 0 AndAlso index < Values.Count, Values(index), _Empty)
            End Get
            Set(value As T)
                While Values.Count <= index
                    Values.Add(_Empty)
                End While
                Values(index) = value
            End Set
        End Property

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return Values.GetEnumerator
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

End Namespace
