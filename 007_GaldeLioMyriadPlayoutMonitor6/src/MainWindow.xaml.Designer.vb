
Partial Public Class MainWindow
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector
    
    Friend WithEvents ThisMainWindow As GaldeLio.MyriadPlayoutMonitor6.MainWindow
    
    Friend WithEvents BottomGridRow As System.Windows.Controls.RowDefinition
    
    Friend WithEvents AudioMonitorView As GaldeLio.MyriadPlayoutCore6.UI.AudioMonitorView
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/MyriadPlayoutMonitor6;component/mainwindow.xaml", System.UriKind.Relative)
        
        #ExternalSource("..\..\MainWindow.xaml",13)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
        
        #End ExternalSource
    End Sub
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend Function _CreateDelegate(ByVal delegateType As System.Type, ByVal handler As String) As System.Delegate Implements System.Windows.Markup.IComponentConnector._CreateDelegate
        Return System.Delegate.CreateDelegate(delegateType, Me, handler)
    End Function
    
    '''<summary>
    '''Connect
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.ThisMainWindow = CType(target,GaldeLio.MyriadPlayoutMonitor6.MainWindow)
            Return
        End If
        If (connectionId = 2) Then
            Me.BottomGridRow = CType(target,System.Windows.Controls.RowDefinition)
            Return
        End If
        If (connectionId = 3) Then
            Me.AudioMonitorView = CType(target,GaldeLio.MyriadPlayoutCore6.UI.AudioMonitorView)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class
