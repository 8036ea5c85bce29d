Imports System.Reflection
Imports System.ComponentModel

''' <summary>
''' These functions give access to the self documenting nature of enum values
''' </summary>
''' <remarks></remarks>
Public Module EnumFunctions

    ''' <summary>
    ''' Use this class to add an order attribute to your enum.
    ''' Use this otherwise useless thing as follows:
    ''' &lt;EnumFunctions.EnumOrderAttribute(Order:=3), Description("Three")&gt; Three8
    ''' </summary>
    ''' <remarks></remarks>
    <AttributeUsage(AttributeTargets.Field, AllowMultiple:=False)>
    Public Class EnumOrderAttribute
        Inherits Attribute

        Public Property Order As Integer

    End Class


    ''' <summary>
    ''' Use this class for enumerated types that have an associated value type
    ''' Use this otherwise useless thing as follows:
    ''' &lt;EnumFunctions.EnumValueTypeAttribute(t:=GetType(Boolean)), Description("Three")&gt; Three9
    ''' </summary>
    ''' <remarks></remarks>
    <AttributeUsage(AttributeTargets.Field, AllowMultiple:=False)>
    Public Class EnumValueTypeAttribute
        Inherits Attribute

        Public Property ValueType As Type

        Public Sub New()

        End Sub

        Public Sub New(t As Type)
            Me.ValueType = t
        End Sub
    End Class

    ''' <summary>
    ''' Gets the descriptions of the Enumerated constants out as Key-Value Pairs for
    ''' capture into UI elements
    ''' </summary>
    ''' <param name="enumType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EnumToKeyValuePairs(enumType As Type) As List(Of KeyValuePair(Of Integer, String))
        Dim result As New List(Of KeyValuePair(Of Integer, String))

        If Not enumType.IsEnum Then
            Return result
        End If

        Dim items As Array = System.Enum.GetValues(enumType)

        For idx As Integer = 0 To items.Length - 1
            result.Add(New KeyValuePair(Of Integer, String)(
                       CInt(items(idx)), EnumFunctions.GetEnumDescription(DirectCast(items(idx), System.Enum))))
        Next

        Return result
    End Function

    ''' <summary>
    ''' Gets the firstAttribute of the custom attributes for the enun value
    ''' </summary>
    ''' <param name="enumConstant"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFirstAttribute(Of T As Attribute)(enumConstant As [Enum]) As T
        Dim fi As FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
        If fi Is Nothing Then
            Return Nothing
        End If

        Dim typ = GetType(T)

        Dim attributes As Attribute() = DirectCast(fi.GetCustomAttributes(GetType(T), False), Attribute())

        If attributes.Length > 0 Then
            Return DirectCast(attributes(0), T)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Gets the description of an enumerated value
    ''' </summary>
    ''' <param name="enumConstant"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetEnumDescription(enumConstant As [Enum]) As String
        Dim fi As FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
        If fi Is Nothing Then
            Return ""
        End If

        Dim attributes As DescriptionAttribute() = DirectCast(fi.GetCustomAttributes(GetType(DescriptionAttribute), False), DescriptionAttribute())

        If attributes.Length > 0 Then
            Return attributes(0).Description
        Else
            Return enumConstant.ToString()
        End If
    End Function

    ''' <summary>
    ''' Gets the property value for the enum value order attribute
    ''' </summary>
    ''' <param name="enumConstant"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetEnumOrder(enumConstant As [Enum]) As Integer
        Dim fi As FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
        If fi Is Nothing Then
            Return -1
        End If

        Dim attributes As EnumOrderAttribute() = DirectCast(fi.GetCustomAttributes(GetType(EnumOrderAttribute), False), EnumOrderAttribute())

        If attributes.Length > 0 Then
            Return attributes(0).Order
        Else
            Return Convert.ToInt32(enumConstant)
        End If
    End Function

    ''' <summary>
    ''' Gets the description of an enumerated value
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EnumDescription(value As [Enum]) As String
        Return GetEnumDescription(value)
    End Function

    ''' <summary>
    ''' Gets the first attribute of the given type for the enumerated value
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FirstAttribute(Of T As Attribute)(value As [Enum]) As T
        Return GetFirstAttribute(Of T)(value)
    End Function

    ''' <summary>
    ''' Gets the value type attribute for an enumerated value
    ''' </summary>
    ''' <param name="enumConstant"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetEnumValueType(enumConstant As [Enum]) As Type
        Dim fi As FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
        If fi Is Nothing Then
            Return Nothing
        End If

        Dim attributes As EnumValueTypeAttribute() = DirectCast(fi.GetCustomAttributes(GetType(EnumValueTypeAttribute), False), EnumValueTypeAttribute())

        If attributes.Length > 0 Then
            Return attributes(0).ValueType
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Gets the value type attribute for an enumerated value
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EnumValueType(value As [Enum]) As Type
        Return GetEnumValueType(value)
    End Function

End Module


Public Class EnumComboItem
    Implements IComparable(Of EnumComboItem)

    Public ReadOnly Property Caption As String = ""
    Public ReadOnly Property EnumValue As [Enum]
    Public ReadOnly Property SortOrder As Integer

    Public Sub New(newType As [Enum])

        Me.EnumValue = newType
        Me.Caption = EnumFunctions.GetEnumDescription(Me.EnumValue)
        Me.SortOrder = EnumFunctions.GetEnumOrder(Me.EnumValue)

    End Sub

    Public Overrides Function ToString() As String
        Return Me.Caption
    End Function

    Public Function CompareTo(other As EnumComboItem) As Integer Implements IComparable(Of EnumComboItem).CompareTo
        If other.SortOrder < Me.SortOrder Then
            Return 1
        ElseIf other.SortOrder > Me.SortOrder Then
            Return -1
        End If

        Return 0
    End Function
End Class
