' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the debug-log
' set-up that part 004 (the auto-importer) runs at start (its command-line debug configuration) and
' the further debug-log calls it makes. It writes plain debug lines and nothing more.
Namespace GaldeLio.Common6

    ''' <summary>How the debug log is to be kept: plain settings, read by InitDebug.</summary>
    Partial Public Class DebugConfig

        Public Property ApplicationName As String = ""
        Public Property CommandLineArgs As New List(Of String)
        Public Property DefaultDebugMode As DebugMode?
        Public Property ForceDebugMode As DebugMode?
        Public Property SuppressAllMessages As Boolean
        Public Property AsynchronousWriteMode As Boolean
        Public Property DebugFilesPath As String = ""
        Public Property LogToConsole As Boolean

        Public Sub New(Optional applicationName As String = "", Optional commandLineArgs As List(Of String) = Nothing,
                       Optional defaultDebugMode As DebugMode? = Nothing, Optional debugFilesPath As String = Nothing)
            Me.ApplicationName = If(applicationName, "")
            If commandLineArgs IsNot Nothing Then Me.CommandLineArgs = commandLineArgs
            Me.DefaultDebugMode = defaultDebugMode
            If debugFilesPath IsNot Nothing Then Me.DebugFilesPath = debugFilesPath
        End Sub

        ''' <summary>True when a /Debug argument was given or a debug mode was set.</summary>
        Public ReadOnly Property DebugRequested As Boolean
            Get
                Return ForceDebugMode.HasValue OrElse DefaultDebugMode.HasValue OrElse
                    CommandLineArgs.Any(Function(a) a IsNot Nothing AndAlso a.StartsWith("/Debug", StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

    End Class

    Partial Public Module ___BRDebug

        ''' <summary>The configuration that InitDebug was given; libraries log through the same one.</summary>
        Public Property SharedConfig As DebugConfig

        ''' <summary>True once InitDebug has run with debugging asked for.</summary>
        Public ReadOnly Property DebugEnabled As Boolean
            Get
                Return SharedConfig IsNot Nothing AndAlso SharedConfig.DebugRequested
            End Get
        End Property

        Public Sub InitDebug(config As DebugConfig, Optional startLogging As Boolean = True)
            SharedConfig = config
            Debug.WriteLine($"Debug log started: {config?.ApplicationName}")
        End Sub

        Public Sub Append(message As String)
            Debug.WriteLine(message)
        End Sub

        Public Sub Append(message As String, mode As DebugMode)
            Debug.WriteLine($"{mode}: {message}")
        End Sub

        ''' <summary>Method entry; part 005's pieces also give the method, file and line (with or without the mode).</summary>
        Public Sub EnterMethod2(Optional mode As DebugMode = DebugMode.Info, Optional message As String = "", Optional method As String = "", Optional file As String = "", Optional line As Integer = 0)
            Debug.WriteLine($"Enter {method} {message}")
        End Sub

        Public Function ExitMethod2(Optional mode As DebugMode = DebugMode.Info, Optional message As String = "", Optional method As String = "", Optional file As String = "", Optional line As Integer = 0) As String
            Debug.WriteLine($"Exit {method} {message}")
            Return message
        End Function

        <Runtime.CompilerServices.Extension>
        Public Function ReportError(message As String, ex As Exception) As String
            Return ReportError(message, ex, True)
        End Function

        ''' <summary>Logs the error; the flags only matter to the real library's message boxes.</summary>
        Public Function ReportError(message As String, ex As Exception, silent As Boolean, showDetails As Boolean) As String
            Return ReportError(message, ex, silent)
        End Function

        ''' <summary>Debug.WriteLine writes at once, so there is nothing buffered to flush.</summary>
        Public Sub FlushAsyncLogs()
            Debug.Flush()
        End Sub

        ''' <summary>Old debug files are removed by the real library; this one writes no files.</summary>
        Public Function CleanupAsync() As Task
            Return Task.CompletedTask
        End Function

    End Module

End Namespace
