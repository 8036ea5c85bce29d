' Stand-in for the WPF half of the maker's GaldeLio.Common6 library (not served by any registry):
' what part 004 (the auto-importer) calls from it: running shutdown work on the application's
' thread, the default culture, and the UI library's debug set-up. Each does its plain work.
Imports System.Globalization
Imports System.Windows

Namespace GaldeLio.Common6

    Partial Public Class DispatchService

        ''' <summary>Runs the action on the application's dispatcher (or here, when there is none) and completes when it has run.</summary>
        Public Shared Function InvokeAsyncFn(action As Action) As Task
            Dim dispatcher = Application.Current?.Dispatcher
            If dispatcher Is Nothing OrElse dispatcher.CheckAccess() Then
                action()
                Return Task.CompletedTask
            End If
            Return RunOnLoopAsync(dispatcher, action)
        End Function

    End Class

    Partial Public Class HelperWpf

        ''' <summary>Makes the culture (e.g. "en-GB") the default of every thread; an empty or unknown code changes nothing.</summary>
        Public Shared Sub SetApplicationDefaultCulture(cultureCode As String)
            If String.IsNullOrWhiteSpace(cultureCode) Then Exit Sub
            Try
                Dim culture = CultureInfo.GetCultureInfo(cultureCode)
                CultureInfo.DefaultThreadCurrentCulture = culture
                CultureInfo.DefaultThreadCurrentUICulture = culture
                System.Threading.Thread.CurrentThread.CurrentCulture = culture
                System.Threading.Thread.CurrentThread.CurrentUICulture = culture
            Catch ex As CultureNotFoundException
                ___BRDebug.ReportError($"setting the culture '{cultureCode}'", ex, True)
            End Try
        End Sub

    End Class

End Namespace

Namespace GaldeLio.Common6.UI

    Partial Public Class CommonUIShared

        ''' <summary>The debug configuration the UI library logs through.</summary>
        Public Shared Property DebugConfig As DebugConfig

        Public Shared Sub SetDebugMode(config As DebugConfig)
            DebugConfig = config
        End Sub

    End Class

End Namespace
