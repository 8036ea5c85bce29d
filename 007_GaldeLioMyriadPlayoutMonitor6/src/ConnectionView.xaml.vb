' A WPF user control, a partial class paired with its XAML, that exposes two bindable dependency
' properties: the connection object it displays and an extra content slot the host can fill. Both
' default to Nothing, and WPF raises their change notifications itself. The class also implements
' INotifyPropertyChanged with a helper that raises the event by property name.
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.MyriadPlayoutMonitor6.Connections

Partial Public Class ConnectionView

    Implements INotifyPropertyChanged

#Region "Properties"

    ''' <summary>
    ''' Registered under the CLR property's name so XAML bindings and GetValue/SetValue use the same
    ''' key; it stays Nothing until a connection is assigned.
    ''' </summary>
    Public Shared ReadOnly ConnectionProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(Connection), GetType(ApplicationConnectionBase), GetType(ConnectionView), New PropertyMetadata(Nothing))

    Public Property Connection As ApplicationConnectionBase
        Get
            Return GetValue(ConnectionProperty)
        End Get
        Set(value As ApplicationConnectionBase)
            SetValue(ConnectionProperty, value)
        End Set
    End Property

    Public Shared ReadOnly AdditionalContentProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(AdditionalContent), GetType(Object), GetType(ConnectionView), New PropertyMetadata(Nothing))

    Public Property AdditionalContent As Object
        Get
            Return GetValue(AdditionalContentProperty)
        End Get
        Set(value As Object)
            SetValue(AdditionalContentProperty, value)
        End Set
    End Property

#End Region

#Region "Construct/Destruct"

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#End Region

#Region "Property Changers"

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

End Class
