' Stand-in for WPF's PresentationFramework, for test runs only (see Application.vb): the markup
' loader that part 001's own InitializeComponent calls with its Application.xaml. Mono has no XAML
' runtime; that page sets nothing on the application (no resources, no start-up window), so loading
' it leaves the application as it is.
Namespace System.Windows

    Partial Public Class Application

        Public Shared Sub LoadComponent(component As Object, resourceLocator As Uri)
            If component Is Nothing Then Throw New ArgumentNullException(NameOf(component))
            If resourceLocator Is Nothing Then Throw New ArgumentNullException(NameOf(resourceLocator))
        End Sub

    End Class

End Namespace
