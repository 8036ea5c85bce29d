' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the debug-log calls
' in the further shapes part 005's media catalog pieces (ConnectionSr-Media .AdvertLines,
' .MediaPackAndPersonalJumps, .ChangeNotificationAndStatistics, .ImportReportAndDecks) make them -- calls on the debug mode in force with the mode to log at, a method tracker, an error report
' named fatal or with the sender left out -- and a folder made without a silent flag. They write plain debug lines, as the rest of the stand-in does.
Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6.DebugModeCalls

    ''' <summary>Calls made on the debug mode in force, naming the mode to log at (DebugMode.Append(DebugMode, ...)).</summary>
    Public Module MediaCatalogDebugModeLog

        <Extension>
        Public Sub EnterMethod(mode As DebugMode, logAt As DebugMode, Optional message As String = "", <CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"{logAt}: > {method} {message}")
        End Sub

        <Extension>
        Public Sub ExitMethod(mode As DebugMode, logAt As DebugMode, <CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"{logAt}: < {method}")
        End Sub

        <Extension>
        Public Sub Append(mode As DebugMode, logAt As DebugMode, message As String)
            Debug.WriteLine($"{logAt}: {message}")
        End Sub

        ''' <summary>Writes the method's entry now and its exit when the tracker is disposed.</summary>
        <Extension>
        Public Function GetMethodTracker(mode As DebugMode, logAt As DebugMode, <CallerMemberName> Optional method As String = "") As IDisposable
            Return New DebugExitMethod(logAt, "", method)
        End Function

    End Module

End Namespace

Namespace GaldeLio.Common6

    Partial Public Module ___BRDebug

        ''' <summary>An error report that says whether the error is fatal (ReportError(..., FatalError:=True)); gives the message.</summary>
        Public Function ReportError(message As String, ex As Exception, FatalError As Boolean, Optional mode As DebugMode = DebugMode.Errors) As String
            Debug.WriteLine($"Error{If(FatalError, " (fatal)", "")}: {message}: {ex?.Message}")
            Return message
        End Function

        ''' <summary>An error report with the sender left out and a silent flag (ReportError(, message, ex, True)); gives the message.</summary>
        Public Function ReportError(Of TFlag)(Optional sender As Object = Nothing, Optional message As String = "", Optional ex As Exception = Nothing, Optional silent As TFlag = Nothing) As String
            Debug.WriteLine($"Error: {message}: {ex?.Message}")
            Return message
        End Function

    End Module

    Partial Public Module ___BRGeneral

        ''' <summary>Creates the folder (and its parents) when missing; False when it cannot be created.</summary>
        Public Function CreateDirectory(folder As String) As Boolean
            Return SharedMethods.CreateDirectory(folder, True)
        End Function

    End Module

End Namespace
