' Reads metadata attached to enum constants by reflection. Each lookup finds the public field
' named by the constant's ToString and reads one custom attribute from it, falling back when the
' field or the attribute is absent. Description text gives captions, EnumOrder gives sort
' positions, and EnumValueTypeAttribute lets a constant declare an associated Type.
' EnumToKeyValuePairs builds integer and caption pairs for a whole enum type, and the short-named
' functions forward to the Get-prefixed ones.
Imports System.ComponentModel

Public Module EnumFunctions

#Region "EnumToKeyValuePair Functions"
    ''' <summary>
    ''' Returns an empty list for a non-enum type rather than throwing. The pairs follow the order
    ''' GetValues returns, which is by value and not by EnumOrder.
    ''' </summary>
    Public Function EnumToKeyValuePairs(enumType As Type) As List(Of KeyValuePair(Of Integer, String))

        Dim result As New List(Of KeyValuePair(Of Integer, String))
        If Not enumType.IsEnum Then
            Return result
        End If

        Dim types As Array = [Enum].GetValues(enumType)
        For i As Integer = 0 To types.Length - 1
            result.Add(New KeyValuePair(Of Integer, String)(CInt(types(i)), GetEnumDescription(DirectCast(types(i), [Enum]))))
        Next

        Return result
    End Function
#End Region

#Region "Get first attribute of a Type from Enum"
    ''' <summary>
    ''' Returns Nothing when the constant matches no field, such as an unnamed flags combination, or
    ''' when the field carries no attribute of type T.
    ''' </summary>
    Public Function GetFirstAttribute(Of T As System.Attribute)(ByVal enumConstant As [Enum]) As T
        Dim fi As System.Reflection.FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
        If fi Is Nothing Then Return Nothing
        Dim attributeType As Type = GetType(T) ' get attribute Type
        Dim aryAttributes As System.Attribute() = fi.GetCustomAttributes(GetType(T), False)
        If aryAttributes.Length > 0 Then Return CType(aryAttributes(0), T)
        Return Nothing
    End Function

    ''' <summary>
    ''' Falls back to the constant's name when there is no Description attribute, but to an empty
    ''' string when the value matches no field.
    ''' </summary>
    Public Function GetEnumDescription(ByVal enumConstant As [Enum]) As String
        Dim fi As System.Reflection.FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
        If fi Is Nothing Then Return ""
        Dim aryAttributes As DescriptionAttribute() = fi.GetCustomAttributes(GetType(DescriptionAttribute), False)
        If aryAttributes.Length > 0 Then Return aryAttributes(0).Description
        Return enumConstant.ToString()
    End Function

    ''' <summary>
    ''' AllowMultiple is False, so a constant has at most one Order and index 0 is the only
    ''' candidate.
    ''' </summary>
    <System.AttributeUsage(System.AttributeTargets.Field, AllowMultiple:=False)>
    Public Class EnumOrderAttribute
        Inherits System.Attribute

        Public Sub New()

        End Sub

        Public Property Order As Integer
    End Class

    ''' <summary>
    ''' A missing field gives -1, while a field without the attribute falls back to its numeric
    ''' value. Ordered and unordered constants therefore share one scale: Order=10 sorts after a
    ''' plain constant whose value is 3.
    ''' </summary>
    Public Function GetEnumOrder(ByVal enumConstant As [Enum]) As Integer
        Dim fi As System.Reflection.FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
        If fi Is Nothing Then Return -1
        Dim aryAttributes As EnumOrderAttribute() = fi.GetCustomAttributes(GetType(EnumOrderAttribute), False)
        If aryAttributes.Length > 0 Then Return aryAttributes(0).Order
        Return Convert.ToInt32(enumConstant)
    End Function

    ' ENGLISH SHORTHAND VERSIONS

    Public Function EnumDescription(ByVal value As [Enum]) As String
        Return GetEnumDescription(value)
    End Function

    Public Function FirstAttribute(Of T As System.Attribute)(ByVal value As [Enum]) As T
        Return GetFirstAttribute(Of T)(value)
    End Function

    <System.AttributeUsage(System.AttributeTargets.Field, AllowMultiple:=False)>
    Public Class EnumValueTypeAttribute
        Inherits System.Attribute

        Public Sub New()

        End Sub

        Public Sub New(t As Type)
            ValueType = t
        End Sub

        Public Property ValueType As Type
    End Class

    ''' <summary>
    ''' Returns Nothing both for a missing field and for a field without EnumValueTypeAttribute, so
    ''' callers cannot tell the two cases apart.
    ''' </summary>
    Public Function GetEnumValueType(ByVal enumConstant As [Enum]) As Type
        Dim fi As System.Reflection.FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
        If fi Is Nothing Then Return Nothing
        Dim aryAttributes As EnumValueTypeAttribute() = fi.GetCustomAttributes(GetType(EnumValueTypeAttribute), False)
        If aryAttributes.Length > 0 Then Return aryAttributes(0).ValueType
        Return Nothing
    End Function

    Public Function EnumValueType(ByVal value As [Enum]) As Type
        Return GetEnumValueType(value)
    End Function

#End Region
End Module
