' Stand-in for the maker's GaldeLio.Common6 UI library (not served by any registry): the browser
' window (a WPF window around Microsoft's WebView2 control) that part 006's first-run setup opens to
' catch the station portal's key. It starts WebView2 when shown and passes on its events.
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.Wpf

Namespace GaldeLio.Common6.UI

    ''' <summary>How the browser window looks and what the browser may do.</summary>
    Public Class WebBrowserWindowParams
        Public Property IsInPrivateModeEnabled As Boolean
        Public Property BrowserTempFolder As String = ""
        Public Property WindowSize As Size = New Size(800, 600)
        Public Property CanResize As Boolean = True
        Public Property CentreOverElement As FrameworkElement
        Public Property AllowScripts As Boolean
        Public Property AllowPopups As Boolean
        Public Property ShowOkCancelButtons As Boolean
        Public Property ShowHeader As Boolean
        Public Property HeaderText As String = ""
        Public Property WindowText As String = ""
    End Class

    ''' <summary>Where the browser should go.</summary>
    Public Class WebBrowserWindowNavigationParams
        Public Enum NavigationTypeEnum
            NavigateToUri = 0
            NavigateToString = 1
        End Enum
        Public Property NavigationType As NavigationTypeEnum
        Public Property NavigationUri As Uri
        Public Property Html As String = ""
    End Class

    ''' <summary>A window holding a WebView2 browser.</summary>
    Public Class WebBrowserWindow
        Inherits Window

        Public ReadOnly Property Params As WebBrowserWindowParams
        Public ReadOnly Property Browser As New WebView2

        Public Event OnCoreWebView2InitializationCompleted(args As CoreWebView2InitializationCompletedEventArgs, settings As CoreWebView2Settings)
        Public Event OnCoreWebView2InitializationFailed(exception As Exception)
        Public Event OnNavigating(args As CoreWebView2NavigationStartingEventArgs)
        Public Event OnNavigated(uri As Uri, args As CoreWebView2NavigationCompletedEventArgs)

        Public Sub New(params As WebBrowserWindowParams)
            _Params = If(params, New WebBrowserWindowParams)
            Title = _Params.WindowText
            Width = _Params.WindowSize.Width
            Height = _Params.WindowSize.Height
            ResizeMode = If(_Params.CanResize, ResizeMode.CanResize, ResizeMode.NoResize)
            Dim panel As New DockPanel
            If _Params.ShowHeader Then
                Dim header As New TextBlock With {.Text = _Params.HeaderText}
                DockPanel.SetDock(header, Dock.Top)
                panel.Children.Add(header)
            End If
            panel.Children.Add(Browser)
            Content = panel
            AddHandler Browser.CoreWebView2InitializationCompleted, AddressOf Browser_InitializationCompleted
            AddHandler Browser.NavigationStarting, Sub(s, e) RaiseEvent OnNavigating(e)
            AddHandler Browser.NavigationCompleted, Sub(s, e) RaiseEvent OnNavigated(Browser.Source, e)
            AddHandler Loaded, AddressOf WebBrowserWindow_Loaded
        End Sub

        Private Async Sub WebBrowserWindow_Loaded(sender As Object, e As RoutedEventArgs)
            Try
                Dim environment = Await CoreWebView2Environment.CreateAsync(Nothing, If(String.IsNullOrEmpty(Params.BrowserTempFolder), Nothing, Params.BrowserTempFolder))
                Await Browser.EnsureCoreWebView2Async(environment)
            Catch ex As Exception
                RaiseEvent OnCoreWebView2InitializationFailed(ex)
            End Try
        End Sub

        Private Sub Browser_InitializationCompleted(sender As Object, e As CoreWebView2InitializationCompletedEventArgs)
            If Not e.IsSuccess Then
                RaiseEvent OnCoreWebView2InitializationFailed(e.InitializationException)
                Exit Sub
            End If
            RaiseEvent OnCoreWebView2InitializationCompleted(e, Browser.CoreWebView2.Settings)
        End Sub

        Public Sub Navigate(params As WebBrowserWindowNavigationParams)
            If params Is Nothing OrElse Browser.CoreWebView2 Is Nothing Then Exit Sub
            Select Case params.NavigationType
                Case WebBrowserWindowNavigationParams.NavigationTypeEnum.NavigateToUri
                    If params.NavigationUri IsNot Nothing Then Browser.CoreWebView2.Navigate(params.NavigationUri.ToString())
                Case Else
                    Browser.CoreWebView2.NavigateToString(If(params.Html, ""))
            End Select
        End Sub

    End Class

End Namespace
