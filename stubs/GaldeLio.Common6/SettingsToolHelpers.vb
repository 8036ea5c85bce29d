' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): helpers part 006
' (the settings program) calls: registry reads, folder creation, SQL Server instance discovery and
' database creation, and the firewall set-up of the Myriad programs. The registry and folders are
' used for real; no SQL Server can be found or created here (no instances, creation fails); the
' firewall set-up asks netsh for its rules (the netsh stand-in in stubs/ answers here) and the RES
' set-up runs the remote edit configuration tool when it lies beside the program.
Imports System.IO
Imports Microsoft.Win32

Namespace GaldeLio.Common6

    ''' <summary>Reads values from the Windows registry.</summary>
    Partial Public Class BRRegistry

        Public Enum HiveConstants
            HKEY_CURRENT_USER = 0
            HKEY_LOCAL_MACHINE = 1
            HKLM = HKEY_LOCAL_MACHINE
        End Enum

        ''' <summary>The DWORD value, or <paramref name="defaultValue"/> when the key or value is missing.</summary>
        Public Shared Function ReadDWord(hive As HiveConstants, keyName As String, valueName As String, defaultValue As Integer) As Integer
            Return ReadValue(hive, keyName, valueName, defaultValue)
        End Function

        ''' <summary>The value when it is of type T, or <paramref name="defaultValue"/> when the key or value is missing.</summary>
        Private Shared Function ReadValue(Of T)(hive As HiveConstants, keyName As String, valueName As String, defaultValue As T) As T
            Try
                Dim root As RegistryKey = If(hive = HiveConstants.HKEY_LOCAL_MACHINE, Registry.LocalMachine, Registry.CurrentUser)
                Using key = root.OpenSubKey(keyName, False)
                    Dim value = key?.GetValue(valueName)
                    If TypeOf value Is T Then Return DirectCast(value, T)
                End Using
            Catch ex As Exception
            End Try
            Return defaultValue
        End Function

    End Class

    Partial Public Class SharedMethods

        ''' <summary>Creates the folder (and its parents) when missing; False when it cannot be created.</summary>
        Public Shared Function CreateDirectory(folder As String, silentMode As Boolean) As Boolean
            Try
                Directory.CreateDirectory(folder)
                Return True
            Catch ex As Exception
                ReportError($"Creating the folder {folder}", ex, silentMode)
                Return False
            End Try
        End Function

    End Class

    Partial Public Module DatabaseMethods

        ''' <summary>The SQL Server instances on this computer at or above the version: none here.</summary>
        Public Function GetLocalSQLDBInstances(minimumVersion As Version) As List(Of String)
            Return New List(Of String)
        End Function

        ''' <summary>The LocalDB instances on this computer: none here.</summary>
        Public Function GetLocalDBInstances() As List(Of String)
            Return New List(Of String)
        End Function

    End Module

    Partial Public Class Databases

        ''' <summary>Creates a database on the server: no SQL Server is here, so it fails.</summary>
        Public Shared Function CreateDatabase(connectionString As String, databaseName As String, databaseType As DatabaseDescription.DatabaseTypeEnum, description As String, silentMode As Boolean) As Boolean
            Return False
        End Function

    End Class

    ''' <summary>Firewall rules for the Myriad programs.</summary>
    Partial Public Class FirewallMethods

        ''' <summary>The inbound TCP port of the local Myriad daemons' web services.</summary>
        Public Const MyriadDaemonsPort As Integer = 9180

        ''' <summary>Adds the firewall rule for the local Myriad daemons through netsh; True when netsh succeeds.</summary>
        Public Shared Function RunFirewallConfiguration() As Boolean
            Return RunProgram("netsh", $"advfirewall firewall add rule name=""Myriad Daemons"" dir=in action=allow protocol=TCP localport={MyriadDaemonsPort}")
        End Function

        ''' <summary>Runs the remote edit server's configuration tool (MyriadRES6Config, part 002) from the program's
        ''' folder; False when it is not there or fails.</summary>
        Public Shared Function RunRESConfigTool() As Boolean
            Dim tool = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MyriadRES6Config.exe")
            If Not File.Exists(tool) Then Return False
            Return RunProgram(tool, "")
        End Function

        Private Shared Function RunProgram(fileName As String, arguments As String) As Boolean
            Try
                Using p = Process.Start(New ProcessStartInfo(fileName, arguments) With {.UseShellExecute = False, .CreateNoWindow = True})
                    If p Is Nothing Then Return False
                    p.WaitForExit(60000)
                    Return p.HasExited AndAlso p.ExitCode = 0
                End Using
            Catch ex As Exception
                Return False
            End Try
        End Function

    End Class

End Namespace

Namespace GaldeLio.Common6

    Partial Public Module ___BRDebug

        ''' <summary>Starts debug logging from the program's command line.</summary>
        Public Sub InitDebug(commandLineArgs As List(Of String))
            InitDebug(New DebugConfig(Reflection.Assembly.GetEntryAssembly()?.GetName().Name, commandLineArgs))
        End Sub

        ''' <summary>Logs the error of <paramref name="sender"/> with its detail text.</summary>
        Public Function ReportError(sender As Object, message As String, detail As String, silent As Boolean) As String
            Return ReportError(message, CObj(detail), silent)
        End Function

        ''' <summary>Logs the error of <paramref name="sender"/>; the flags only matter to the real library's message box.</summary>
        Public Function ReportError(sender As Object, message As String, ex As Exception, silent As Boolean, showDetails As Boolean) As String
            Return ReportError(message, ex, silent)
        End Function

    End Module

    Partial Public Module ___BRGeneral

        ''' <summary>The enum member's Description attribute, else its name.</summary>
        Public Function EnumDescription(value As [Enum]) As String
            Return EnumFunctions.EnumDescription(value)
        End Function

    End Module

End Namespace
