' Turns a ListViewItem into its position in the parent ListView as a string. It adds an optional
' integer base from the parameter, so "1" gives 1-based numbering: index 0 shows "1".
Imports System.Windows.Data
Imports System.Windows
Imports System.Windows.Controls

Public Class ListViewIndexConverter
    Implements IValueConverter


    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        Dim item As ListViewItem = DirectCast(value, ListViewItem)
        Dim listView As ListView = TryCast(ItemsControl.ItemsControlFromItemContainer(item), ListView)
        ' UnsetValue lets the binding use its fallback when the item is not inside a ListView.
        If listView Is Nothing Then Return DependencyProperty.UnsetValue

        Dim baseValue As Integer = 0

        If parameter IsNot Nothing AndAlso IsNumeric(parameter) Then
            ' A numeric but non-integer parameter such as "1.5" passes IsNumeric but fails
            ' TryParse, which leaves the base at 0.
            Integer.TryParse(CStr(parameter), baseValue)
        End If
        ' offset to list start
        Dim listIndex As Integer = baseValue + listView.ItemContainerGenerator.IndexFromContainer(item)


        Return listIndex.ToString()

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class
