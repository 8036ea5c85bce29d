' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the debug-log
' calls in the shapes part 009 (the news library) makes (method enter/exit with caller details,
' appended lines, exceptions, timed blocks). They write plain debug lines and nothing more.
Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6

    ''' <summary>A debug log that a class holds (BRDebug) and passes to DebugFunction blocks.</summary>
    Partial Public Class DebugLogger

        Public Property DebugMode As DebugMode = DebugMode.Debug

        Public Sub Append(message As String)
            Debug.WriteLine(message)
        End Sub

        Public Sub Append(mode As DebugMode, message As String)
            Debug.WriteLine($"{mode}: {message}")
        End Sub

        Public Sub Append(message As String, mode As DebugMode, indent As DebugIndent)
            Debug.WriteLine($"{mode}: {message}")
        End Sub

        Public Sub Append2(message As String)
            Append(message)
        End Sub

        Public Sub Append2(mode As DebugMode, message As String)
            Append(mode, message)
        End Sub

        Public Sub EnterMethod2(Optional mode As DebugMode = DebugMode.Debug, Optional message As String = "", Optional method As String = "", Optional file As String = "", Optional line As Integer = 0)
            Debug.WriteLine($"Enter {method} {message}")
        End Sub

        Public Sub ExitMethod2(Optional mode As DebugMode = DebugMode.Debug, Optional message As String = "", Optional method As String = "", Optional file As String = "", Optional line As Integer = 0)
            Debug.WriteLine($"Exit {method} {message}")
        End Sub

        Public Sub AppendException(ex As Exception)
            Debug.WriteLine($"Exception: {ex}")
        End Sub

        Public Sub AppendException2(ex As Exception)
            AppendException(ex)
        End Sub

        Public Function ReportError(message As String, detail As Object, silent As Boolean) As String
            Debug.WriteLine($"Error: {message}: {detail}")
            Return message
        End Function

        Public Function ReportError(message As String, ex As Exception, Optional silent As Boolean = True, Optional showDetails As Boolean = True) As String
            Debug.WriteLine($"Error: {message}: {ex?.Message}")
            Return message
        End Function

    End Class

    ''' <summary>The shared debug log that the parts name BRDebug.</summary>
    Public Module DebugShared

        Public ReadOnly Property BRDebug As New DebugLogger

        Public Sub AppendDebug(message As String)
            BRDebug.Append(message)
        End Sub

        <Extension>
        Public Sub AppendDebug(ex As Exception)
            BRDebug.AppendException(ex)
        End Sub

    End Module

    ''' <summary>Writes an enter line now and an exit line when disposed.</summary>
    Public Class DebugFunction
        Implements IDisposable

        Private ReadOnly _logger As DebugLogger
        Private ReadOnly _message As String

        Public Sub New(logger As DebugLogger, Optional message As String = "", <CallerMemberName> Optional caller As String = "")
            _logger = logger
            _message = $"{caller} {message}"
            _logger?.EnterMethod2(logger.DebugMode, _message)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _logger?.ExitMethod2(_logger.DebugMode, _message)
        End Sub

    End Class

    ''' <summary>Writes how long the block took when disposed.</summary>
    Public Class DebugTimer
        Implements IDisposable

        Private ReadOnly _watch As Stopwatch = Stopwatch.StartNew
        Private ReadOnly _caller As String

        Public Sub New(<CallerMemberName> Optional caller As String = "")
            _caller = caller
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Debug.WriteLine($"{_caller} took {_watch.ElapsedMilliseconds} ms")
        End Sub

    End Class

    Partial Public Module ___BRDebug

        Public Sub EnterMethod(mode As DebugMode)
            Debug.WriteLine($"Enter ({mode})")
        End Sub

        Public Sub EnterMethod(message As String, ParamArray args() As Object)
            Debug.WriteLine($"Enter {message} {String.Join(", ", args)}")
        End Sub

        Public Sub Append2(mode As DebugMode, message As String)
            Debug.WriteLine($"{mode}: {message}")
        End Sub

        Public Sub Append2(message As String)
            Debug.WriteLine(message)
        End Sub

        ''' <summary>A line at a debug level, as parts 009 and 001 give the level first.</summary>
        Public Sub Append(mode As DebugMode, message As String)
            Append2(mode, message)
        End Sub

        Public Sub AppendException(ex As Exception)
            Debug.WriteLine($"Exception: {ex}")
        End Sub

        Public Sub AppendException2(ex As Exception)
            Debug.WriteLine($"Exception: {ex}")
        End Sub


    End Module

    ''' <summary>The same log under the other hidden name that part 009 calls.</summary>
    Public NotInheritable Class __BRDebug

        Public Shared Sub EnterMethod(Optional mode As DebugMode = DebugMode.Debug, Optional message As String = "")
            Debug.WriteLine($"Enter {message}")
        End Sub

        Public Shared Sub ExitMethod(Optional mode As DebugMode = DebugMode.Debug, Optional message As String = "")
            Debug.WriteLine($"Exit {message}")
        End Sub

        Public Shared Sub Append(Optional mode As DebugMode = DebugMode.Debug, Optional message As String = "")
            Debug.WriteLine(message)
        End Sub

        Public Shared Sub AppendException(ex As Exception)
            Debug.WriteLine($"Exception: {ex}")
        End Sub

    End Class

    ''' <summary>The same log under a third hidden name (one call in part 009).</summary>
    Public NotInheritable Class ___DortaNex

        Public Shared Sub AppendException2(ex As Exception)
            Debug.WriteLine($"Exception: {ex}")
        End Sub

    End Class

End Namespace

Namespace GaldeLio.Common6

    Partial Public Module ___BRDebug

        ''' <summary>Writes one formatted line (or an empty one).</summary>
        Public Sub WriteLine()
            Debug.WriteLine("")
        End Sub

        Public Sub WriteLine(format As String, ParamArray args() As Object)
            Debug.WriteLine(If(args Is Nothing OrElse args.Length = 0, format, String.Format(format, args)))
        End Sub

    End Module

End Namespace
