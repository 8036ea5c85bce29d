' Reports whether a bound item container is the last one in its ItemsControl, by comparing its
' generator index with Items.Count - 1. Example: three items and a container at index 2 give 2 = 3
' - 1, which is True.
Imports System.Windows.Data
Imports System.Windows
Imports System.Windows.Controls

Public Class IsLastItemInContainerConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' The value must be the container element itself; any other type fails the cast.
        Dim item As DependencyObject = DirectCast(value, DependencyObject)
        Dim container As ItemsControl = ItemsControl.ItemsControlFromItemContainer(item)
        ' An element that is not hosted as an item container gives False.
        If container Is Nothing Then Return False

        Return container.ItemContainerGenerator.IndexFromContainer(item) = container.Items.Count - 1
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class
