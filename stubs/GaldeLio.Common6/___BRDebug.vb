' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): its debug-log
' module, which the parts call by this name. It writes plain debug lines and nothing more.
Namespace GaldeLio.Common6

    Public Enum DebugMode
        Info
        Verbose
        Debug
        Max
        Details
        News
        Database
        Full
        DebugModeNotice
        Problems
        Detail
        Details_All
        Trace
        Ocp
        Expanded
        Mutation
        Warning
        Traffic
        Errors
        FTP
        Detailed
        Login
        [Function]
        Normal
        Problem
        dmDefault
        Development6
        Playout
        Hardware
        Function_Progress_Message_Errors
        Commands
        Media
        Keyboard
        Connection
        Dump
        WebApi
        Extra5
        ConsoleOnly
        Downloaded
        Enabled
        Functions
        Inner
        Remote
        RemoteEditing
        SignalR
        Standard
        Minimal
        [Error]
        WebService
        MyriadRemoteWebservice
        Favourites
        MyriadMediaPlayerSignalR
        Server
        RemoteServer
        Information
        Advanced
        RemoteEditServer
        Sequence
        [On]
        All
        Enter
        High
        Leave
        Method
        Serverd
        CumulativeTiming
        Middle
        Notice
        Outgoing
        RES
        RestApi
        Schedule
        Informational
        Log
        MethodTrace
        Services
        General
    End Enum

    Public Enum DebugIndent
        None
        Increase
        Decrease
        diNone = None
        Level0 = None
        UnIndentLine
    End Enum

    Partial Public Module ___BRDebug

        Public Sub Append(message As String, mode As DebugMode, indent As DebugIndent)
            Debug.WriteLine($"{mode}: {message}")
        End Sub

        ''' <summary>Writes the method's start; what it answers is handed back to ExitMethod (or kept as the debug mode to log at).</summary>
        Public Function EnterMethod(Optional message As String = "", Optional method As String = "", Optional file As String = "", Optional info As String = "", Optional line As Integer = 0) As DebugMethodScope
            Debug.WriteLine($"Enter {method} {message}")
            Return New DebugMethodScope(message)
        End Function

        Public Sub ExitMethod(Optional message As String = "")
            Debug.WriteLine($"Exit {message}")
        End Sub

        ''' <summary>Logs the error; the silent flag only matters to the real library's message box.</summary>
        Public Function ReportError(message As String, ex As Exception, silent As Boolean) As String
            Debug.WriteLine($"Error: {message}: {ex?.Message}")
            Return message
        End Function

    End Module

End Namespace
