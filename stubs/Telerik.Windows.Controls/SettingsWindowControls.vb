' Stand-in for Telerik UI for WPF (Telerik.Windows.Controls), which no registry serves: the menu item,
' multi-select combo box, routed event args, theme manager and window properties that part 006's
' windows (MainWindow.xaml, ManagementServiceSettingsWindow.xaml) name. Plain WPF controls underneath.

Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls

<Assembly: System.Windows.Markup.XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls")>
<Assembly: System.Windows.Markup.XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows")>

Namespace Telerik.Windows

    ''' <summary>Routed event data of Telerik controls (a plain RoutedEventArgs).</summary>
    Public Class RadRoutedEventArgs
        Inherits RoutedEventArgs

        Public Sub New()
        End Sub

        Public Sub New(routedEvent As RoutedEvent, source As Object)
            MyBase.New(routedEvent, source)
        End Sub
    End Class

End Namespace

Namespace Telerik.Windows.Controls

    Public Delegate Sub RadRoutedEventHandler(sender As Object, e As Telerik.Windows.RadRoutedEventArgs)

    ''' <summary>A menu item whose Click carries RadRoutedEventArgs.</summary>
    Public Class RadMenuItem
        Inherits MenuItem

        ''' <summary>
        ''' Raised on this item only, after MenuItem's routed Click; unlike Telerik's routed Click,
        ''' it does not bubble up to containers.
        ''' </summary>
        Public Shadows Event Click As RadRoutedEventHandler

        Protected Overrides Sub OnClick()
            MyBase.OnClick()
            RaiseEvent Click(Me, New Telerik.Windows.RadRoutedEventArgs(MenuItem.ClickEvent, Me))
        End Sub
    End Class

    ''' <summary>A combo box that can hold several selected items.</summary>
    Public Class RadComboBox
        Inherits ComboBox

        Public Shared ReadOnly AllowMultipleSelectionProperty As DependencyProperty =
            DependencyProperty.Register("AllowMultipleSelection", GetType(Boolean), GetType(RadComboBox), New PropertyMetadata(False))

        Public Property AllowMultipleSelection As Boolean
            Get
                Return CBool(GetValue(AllowMultipleSelectionProperty))
            End Get
            Set(value As Boolean)
                SetValue(AllowMultipleSelectionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Never filled: AllowMultipleSelection changes nothing here, unlike Telerik, where
        ''' SelectedItems follows the items the user picks.
        ''' </summary>
        Public ReadOnly Property SelectedItems As New ObservableCollection(Of Object)
    End Class

    ''' <summary>Attached theme of a control subtree.</summary>
    Public NotInheritable Class ThemedControlsManager
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The value is only inherited down the tree; unlike Telerik, no theme's styles are
        ''' applied.
        ''' </summary>
        Public Shared ReadOnly ThemeProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("Theme", GetType(Object), GetType(ThemedControlsManager), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.Inherits))

        Public Shared Function GetTheme(element As DependencyObject) As Object
            Return element.GetValue(ThemeProperty)
        End Function

        Public Shared Sub SetTheme(element As DependencyObject, value As Object)
            element.SetValue(ThemeProperty, value)
        End Sub
    End Class

End Namespace

Namespace Telerik.Windows.Controls.CommonNonThemeProperties

    ''' <summary>Window appearance properties of the Fluent theme, kept as attached values.</summary>
    Public NotInheritable Class FluentProperties
        Private Sub New()
        End Sub

        ''' <summary>
        ''' These values are stored but read by nothing, unlike Telerik's Fluent theme, which styles
        ''' the window from them.
        ''' </summary>
        Public Shared ReadOnly AllowsTransparencyProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("AllowsTransparency", GetType(Boolean), GetType(FluentProperties), New PropertyMetadata(False))
        Public Shared ReadOnly ApplyDefaultWindowEffectProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("ApplyDefaultWindowEffect", GetType(Boolean), GetType(FluentProperties), New PropertyMetadata(False))
        Public Shared ReadOnly ApplyNonClientAreaStyleProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("ApplyNonClientAreaStyle", GetType(Boolean), GetType(FluentProperties), New PropertyMetadata(False))

        Public Shared Function GetAllowsTransparency(element As DependencyObject) As Boolean
            Return CBool(element.GetValue(AllowsTransparencyProperty))
        End Function
        Public Shared Sub SetAllowsTransparency(element As DependencyObject, value As Boolean)
            element.SetValue(AllowsTransparencyProperty, value)
        End Sub
        Public Shared Function GetApplyDefaultWindowEffect(element As DependencyObject) As Boolean
            Return CBool(element.GetValue(ApplyDefaultWindowEffectProperty))
        End Function
        Public Shared Sub SetApplyDefaultWindowEffect(element As DependencyObject, value As Boolean)
            element.SetValue(ApplyDefaultWindowEffectProperty, value)
        End Sub
        Public Shared Function GetApplyNonClientAreaStyle(element As DependencyObject) As Boolean
            Return CBool(element.GetValue(ApplyNonClientAreaStyleProperty))
        End Function
        Public Shared Sub SetApplyNonClientAreaStyle(element As DependencyObject, value As Boolean)
            element.SetValue(ApplyNonClientAreaStyleProperty, value)
        End Sub
    End Class

End Namespace

Namespace Telerik.Windows.Converters

    ''' <summary>A plain list of items, filled in XAML.</summary>
    Public Class ItemCollection
        Inherits Collection(Of Object)
    End Class

End Namespace
