' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the debug-log
' call shapes part 005's station and OCP pieces make (a line written and logged, a method entered
' with its descriptor, an error reported through a debug log, the SignalR log), the remote edit
' server's debug mode, a result's reason. Each
' writes a plain debug line.
Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6

    ''' <summary>Where a debug line comes from: file, class and method.</summary>
    Public Class DebugMethodDescriptor
        Public ReadOnly Property File As String
        Public ReadOnly Property ClassName As String
        Public ReadOnly Property MethodName As String
        Public Sub New(file As String, className As String, methodName As String)
            Me.File = file
            Me.ClassName = className
            Me.MethodName = methodName
        End Sub
        Public Overrides Function ToString() As String
            Return $"{ClassName}.{MethodName}"
        End Function
    End Class

    Partial Public Module ___BRDebug

        ''' <summary>Writes the line and answers it.</summary>
        Public Function AppendAndLog(message As String) As String
            Debug.WriteLine(message)
            Return message
        End Function

        Public Sub EnterMethodAndLog(method As DebugMethodDescriptor)
            Debug.WriteLine($"> {method}")
        End Sub

    End Module

    Partial Public Class DebugLogger
        Public Sub AddToSignalRLog(message As String)
            Debug.WriteLine($"SignalR: {message}")
        End Sub

        Public Function ReportError(sender As Object, message As String, exception As Exception, showMessageBox As Boolean) As String
            Debug.WriteLine($"Error: {message}: {exception?.Message}")
            Return message
        End Function

        Public Function ReportError(ex As Exception, description As String, manuallyReported As Boolean) As String
            Debug.WriteLine($"Error: {description}: {ex?.Message}")
            Return description
        End Function
    End Class

    ''' <summary>The debug modes the remote edit server's pieces write under.</summary>
    Public NotInheritable Class DMC
        Private Sub New()
        End Sub
        Public Shared ReadOnly Property RES_DbgMode As DebugMode = DebugMode.Serverd
    End Class


End Namespace

Namespace GaldeLio.Common6

    ''' <summary>Why a request was answered as it was.</summary>
    Public Enum ResultMessageEnum
        None = 0
        PermissionDenied = 1
    End Enum

End Namespace
