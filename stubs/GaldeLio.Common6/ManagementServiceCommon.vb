' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): what part 008 (the
' management service) uses from it beyond the other stand-in files: the debug mode property,
' metrics flushing, its log set-up, profiles, command-line and range helpers, object cloning, exit
' codes, database listing and the application status. Each does its plain work for real; hosts
' that cannot be reached here (SQL Server, metrics services) are not contacted.
Imports System.IO
Imports Newtonsoft.Json

Namespace GaldeLio.Common6

    Partial Public Module ___BRDebug

        ''' <summary>The debug mode in force: forced, else /DebugMax or /Debug on the command line, else the default, else Info.
        ''' Setting it forces that mode.</summary>
        Public Property DebugMode As DebugMode
            Get
                Dim config = SharedConfig
                If config Is Nothing Then Return DebugMode.Info
                If config.ForceDebugMode.HasValue Then Return config.ForceDebugMode.Value
                If config.CommandLineArgs.Any(Function(a) String.Equals(a, "/DebugMax", StringComparison.OrdinalIgnoreCase)) Then Return DebugMode.Max
                If config.CommandLineArgs.Any(Function(a) String.Equals(a, "/Debug", StringComparison.OrdinalIgnoreCase)) Then Return DebugMode.Debug
                Return If(config.DefaultDebugMode, DebugMode.Info)
            End Get
            Set(value As DebugMode)
                If SharedConfig Is Nothing Then SharedConfig = New DebugConfig()
                SharedConfig.ForceDebugMode = value
            End Set
        End Property

    End Module

    Partial Public Class Metrics

        Public Sub InitializeApplication(params As InitMetricsParams)
            InitializeApplication(params, "")
        End Sub

        ''' <summary>A property dictionary from name, value, name, value...; a name without a value gets "".</summary>
        Public Shared Function GetPropertiesFromPairsArray(ParamArray pairs() As String) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)
            For n As Integer = 0 To pairs.Length - 1 Step 2
                result(pairs(n)) = If(n + 1 < pairs.Length, pairs(n + 1), "")
            Next
            Return result
        End Function

        ''' <summary>Sends what is queued. Nothing is queued for a host here, so there is nothing to send.</summary>
        Public Shared Sub Flush(Optional waitForCompletion As Boolean = False)
        End Sub

    End Class

    Partial Public Class AppLog

        ''' <summary>Logs to folder (made when missing); a Windows-style path (\) is taken as this system's.</summary>
        Public Sub SetupLogging(folder As String, flags As FileFlags, Optional silentMode As Boolean = True)
            If String.IsNullOrEmpty(folder) Then Exit Sub
            SetupLogging(folder.Replace("\"c, Path.DirectorySeparatorChar), "", flags Or FileFlags.LogFile, silentMode)
        End Sub

    End Class

    Partial Public Class SqlConnectionSettings

        ''' <summary>The server (and instance) the connection string names: its Data Source or Server value.
        ''' Setting it puts the new server into the connection string as its Data Source.</summary>
        Public Property ServerNameInstance As String
            Get
                For Each part As String In If(ConnectionString, "").Split(";"c)
                    Dim pair = part.Split({"="c}, 2)
                    If pair.Length = 2 Then
                        Dim key = pair(0).Trim()
                        If key.Equals("Data Source", StringComparison.OrdinalIgnoreCase) OrElse key.Equals("Server", StringComparison.OrdinalIgnoreCase) Then Return pair(1).Trim()
                    End If
                Next
                Return ""
            End Get
            Set(value As String)
                Dim builder As New System.Data.SqlClient.SqlConnectionStringBuilder(If(ConnectionString, "")) With {.DataSource = If(value, "")}
                ConnectionString = builder.ConnectionString
            End Set
        End Property

    End Class

    Partial Public Class Databases

        ''' <summary>The databases of that type on the server. No SQL Server runs here, so it lists none.</summary>
        Public Shared Function ReadAllDatabaseDescriptions(connectionString As String, databaseType As DatabaseDescription.DatabaseTypeEnum,
                                                           Optional timeoutSeconds As Integer = 2, Optional silentMode As Boolean = False) As List(Of DatabaseDescription)
            Return New List(Of DatabaseDescription)
        End Function

    End Class

    ''' <summary>The result of work that gives back no value: only whether it failed and why.</summary>
    Partial Public Class VoidResult
        Inherits ResultBase

        Public Sub New()
            Success = True
        End Sub

        Public Sub New(ex As Exception)
            SetError(Nothing, ex)
        End Sub

    End Class

    ''' <summary>The codes a program exits with.</summary>
    Public Enum ExitCodesEnum
        Success = 0
        Failed = 1
        DirectoryDatabaseNotOpened = 2
        DirectoryApplicationNotRegistered = 3
        DirectorySecurityAreasNotRegistered = 4
        UserCancelled = 20
        UserCancelledOrExitedApplication = 21
        WizardCancelled = 22
        ProfileDirectoryCannotBeCreated = 23
        CouldNotReadSettingsFromMyriadAnywhere = 24
        CouldNotCreateSQLDatabaseConnectionSettings = 25
        CouldNotCreateMyriadDatabase = 26
        RestartRequested = 27
        DatabaseUpgradeNeeded = 28
        Starting = 29
    End Enum

    Partial Public Class CommonShared

        Public Shared Property DebugConfig As DebugConfig

        ''' <summary>Makes this library log with the program's debug set-up.</summary>
        Public Shared Sub SetDebugMode(config As DebugConfig)
            DebugConfig = config
        End Sub

    End Class

    Partial Public Class CloneObject

        ''' <summary>A deep copy made through JSON.</summary>
        Public Shared Function CloneEx(Of T)(source As T) As T
            If source Is Nothing Then Return Nothing
            Return JsonConvert.DeserializeObject(Of T)(JsonConvert.SerializeObject(source))
        End Function

    End Class

    Partial Public Module ModGeneral

        ''' <summary>True when value lies between low and high, both included.</summary>
        Public Function IsInRange(value As Double, low As Double, high As Double) As Boolean
            Return value >= low AndAlso value <= high
        End Function

        ''' <summary>
        ''' source with key, separator and value added, after terminator when source is not empty: for
        ''' example ("", "/Profile", "Profile1", "=", False, " ") gives "/Profile=Profile1". A value that
        ''' holds the terminator is put in double quotes, as GetStringSection2 reads it back.
        ''' </summary>
        Public Function AddStringSection2(source As String, key As String, value As String, Optional separator As String = "=",
                                          Optional caseSensitive As Boolean = False, Optional terminator As String = " ") As String
            Dim text As String = If(value, "")
            If Not String.IsNullOrEmpty(terminator) AndAlso text.Contains(terminator) Then text = """" & text & """"
            Dim section As String = key & separator & text
            If String.IsNullOrEmpty(source) Then Return section
            Return source & terminator & section
        End Function

    End Module

    Partial Public Class Profiles

        ''' <summary>The folder under which each profile of this product has its own folder.</summary>
        Public Shared Function GetProfilesFolder() As String
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "GaldeLio", "Myriad v6")
        End Function

        ''' <summary>The profiles that have a folder in the profiles folder, by name.</summary>
        Public Shared Function ReadAllProfiles(locations As ProfileDescription.LocationTypeFlags) As List(Of ProfileDescription)
            Dim result As New List(Of ProfileDescription)
            Dim folder = GetProfilesFolder()
            If Directory.Exists(folder) Then
                For Each profileFolder In Directory.GetDirectories(folder).OrderBy(Function(f) f, StringComparer.OrdinalIgnoreCase)
                    Dim name = Path.GetFileName(profileFolder)
                    result.Add(New ProfileDescription(ProfileDescription.ProfileTypeEnum.Local, name, name))
                Next
            End If
            Return result
        End Function

    End Class

    Partial Public Class ProfileDescription

        Public Enum ProfileTypeEnum
            Unknown
            Local
            Cloud
        End Enum

        Public Property ProfileType As ProfileTypeEnum
        Public Property ProfileName As String = ""
        Public Property Caption As String = ""

        Public Sub New()
        End Sub

        Public Sub New(profileType As ProfileTypeEnum, profileName As String, caption As String)
            Me.ProfileType = profileType
            Me.ProfileName = profileName
            Me.Caption = caption
        End Sub

    End Class

    Partial Public Class ApplicationStatusBase

        Public Property MachineName As String = ""
        Public Property ApplicationName As String = ""
        Public Property ApplicationVersion As String = ""
        Public Property ProcessStartTimeUtc As Date
        Public Property StatusTimeUtc As Date

        ''' <summary>Fills in the running program: machine, program name and version, when it started and the time of this status.</summary>
        Public Sub InitialiseProperties()
            Dim asm = If(Reflection.Assembly.GetEntryAssembly(), Reflection.Assembly.GetExecutingAssembly())
            MachineName = Environment.MachineName
            ApplicationName = asm.GetName().Name
            ApplicationVersion = asm.GetName().Version.ToString()
            ProcessStartTimeUtc = Process.GetCurrentProcess().StartTime.ToUniversalTime()
            StatusTimeUtc = Date.UtcNow
        End Sub

    End Class

End Namespace
