' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the general
' helpers that part 004 (the auto-importer) calls at start and while it runs: console control,
' disk space, single instance, dates, GUIDs, versions and enum descriptions. Each does its plain
' work for real.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

Namespace GaldeLio.Common6

    Partial Public Module GeneralEx

        ''' <summary>The console events a console control handler is told about.</summary>
        Public Enum CtrlTypes
            CTRL_C_EVENT = 0
            CTRL_BREAK_EVENT = 1
            CTRL_CLOSE_EVENT = 2
            CTRL_LOGOFF_EVENT = 5
            CTRL_SHUTDOWN_EVENT = 6
        End Enum

        Public Delegate Function PHANDLER_ROUTINE(ctrlType As CtrlTypes) As Boolean

        Private ReadOnly _ConsoleHandlers As New List(Of PHANDLER_ROUTINE)

        ''' <summary>
        ''' Registers (or removes) a console control handler. Windows' console API is not here, so
        ''' the handler is only kept; Ctrl+C still reaches the program through Console.CancelKeyPress.
        ''' </summary>
        Public Function SetConsoleCtrlHandler(handler As PHANDLER_ROUTINE, add As Boolean) As Boolean
            SyncLock _ConsoleHandlers
                If add Then _ConsoleHandlers.Add(handler) Else _ConsoleHandlers.Remove(handler)
            End SyncLock
            Return True
        End Function

        ''' <summary>True when the drive holding the system (here: the temporary-files folder) has at least that many bytes free.</summary>
        Public Function CheckAvailableSystemDiskSpace(requiredBytes As Long, Optional silentMode As Boolean = False) As Boolean
            Try
                Dim root = Path.GetPathRoot(Path.GetTempPath())
                Dim free = New DriveInfo(root).AvailableFreeSpace
                If free >= requiredBytes Then Return True
                If Not silentMode Then Console.WriteLine($"Not enough free disk space on {root}: {free} bytes free, {requiredBytes} needed.")
                Return False
            Catch ex As Exception
                ___BRDebug.ReportError("checking the free disk space", ex, silentMode)
                Return True
            End Try
        End Function

    End Module

    Public Enum DateFormatEnum
        dfYYYYMMDD
        dfYYYYMMDDHHMMSS
        dfYYYYMMDDHHMMSSFFF
        dfYYYYMMDDHHMM
        dfHHMM
    End Enum

    Partial Public Module ModGeneral

        ''' <summary>The date in the fixed (culture-free) format named.</summary>
        <System.Runtime.CompilerServices.Extension>
        Public Function ToFixedFormat(value As Date, format As DateFormatEnum) As String
            Select Case format
                Case DateFormatEnum.dfYYYYMMDD
                    Return value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
                Case DateFormatEnum.dfYYYYMMDDHHMMSS
                    Return value.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
                Case Else
                    Return value.ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
            End Select
        End Function

    End Module

    Partial Public Module ___BRGeneral

        Private _InstanceMutex As Mutex

        ''' <summary>A GUID that always follows from the same text (its MD5 hash).</summary>
        Public Function GetGuidForString(text As String) As Guid
            Using md5 = System.Security.Cryptography.MD5.Create()
                Return New Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(If(text, ""))))
            End Using
        End Function

        ''' <summary>The entry program's informational version, else its assembly version; without the "+build" part when asked.</summary>
        Public Function GetApplicationInformationalVersion(Optional removeBuildMetadata As Boolean = False) As String
            Dim asm = If(Assembly.GetEntryAssembly(), Assembly.GetExecutingAssembly())
            Dim version = asm.GetCustomAttribute(Of AssemblyInformationalVersionAttribute)()?.InformationalVersion
            If String.IsNullOrEmpty(version) Then version = asm.GetName().Version.ToString()
            If removeBuildMetadata AndAlso version.Contains("+") Then version = version.Substring(0, version.IndexOf("+"c))
            Return version
        End Function

        ''' <summary>True when another copy of this program (same entry assembly name) already holds its instance lock.</summary>
        Public Function IsApplicationAlreadyRunning(Optional silentMode As Boolean = False) As Boolean
            Dim name = If(Assembly.GetEntryAssembly(), Assembly.GetExecutingAssembly()).GetName().Name
            Dim createdNew As Boolean
            _InstanceMutex = New Mutex(True, "Local\" & name & ".Instance", createdNew)
            If Not createdNew AndAlso Not silentMode Then Console.WriteLine($"{name} is already running.")
            Return Not createdNew
        End Function

    End Module

    Partial Public Class EnumFunctions

        ''' <summary>The member's Description attribute, else its name.</summary>
        Public Shared Function EnumDescription(value As [Enum]) As String
            If value Is Nothing Then Return ""
            Dim field = value.GetType().GetField(value.ToString())
            Dim attribute = field?.GetCustomAttribute(Of DescriptionAttribute)()
            Return If(attribute?.Description, value.ToString())
        End Function

    End Class

    Partial Public Class Firewall

        ''' <summary>Asks on the console whether netsh may reserve the URL and open the firewall; True for yes.</summary>
        Public Shared Function PromptForFirewallFix(baseUrl As String, securityGroup As String) As Boolean
            Console.WriteLine($"Windows refused to listen on {baseUrl}. Reserve it for '{securityGroup}' and open the firewall with netsh? (y/n)")
            Dim answer = Console.ReadLine()
            Return answer IsNot Nothing AndAlso answer.Trim().StartsWith("y", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>Shows the HTTP URL reservations (netsh http show urlacl) for the port.</summary>
        Public Shared Sub DisplayHttpServiceInformation(port As Integer)
            Try
                Using p = Process.Start(New ProcessStartInfo("netsh", "http show urlacl") With {.UseShellExecute = False})
                    p.WaitForExit()
                End Using
            Catch ex As Exception
                Console.WriteLine($"Could not show the HTTP reservations for port {port}: {ex.Message}")
            End Try
        End Sub

    End Class

    ''' <summary>A SQL Server connection string, as settings hold it.</summary>
    Partial Public Class SqlConnectionSettings

        Public Property ConnectionString As String = ""

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            Me.ConnectionString = If(connectionString, "")
        End Sub

    End Class

End Namespace
