' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the application
' log that part 004 (the auto-importer) keeps for its engine and importer groups. It keeps the
' items in memory, raises ItemAdded for each and, once set up with a log file, appends them to it.
' The log line (AppLogItemStruct) is the media engine library's, as part 005 names it
' (MyriadMediaEngineCore6.AppLogItemStruct); it is declared here, where the log that holds it is.
Imports System.IO
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadMediaEngineCore6

    ''' <summary>One log line: where it came from, its heading and its text.</summary>
    Partial Public Structure AppLogItemStruct

        Public Enum SourceTypeEnum
            Unknown
            Info
            Okay_Status_Red
            System
            SoftwarePlugin
            AutoImport
            News
            Application
            App
            AnywhereTunnel
            CaptureStation
            [Error]
            General
            Internal
            None
            Remote
            RemoteSession
            SERVICE
            Services
            Station
            MediaStartStop
            Output
            SourceOcp
            Internal_System
            [REM]
            RemoteEditServer
            Comms
            Action
            Api
            Internal_Direct
            Http
            RemoteClient
            OperatorAction
            Database
            Engine
            UserActionRequired
            User
            serrc
            Directory
            Security
            Network
            RemoteConnection
            Information
            Admin
            Connection
            InvalidRequest
            Local
            MediaPlayer
            Ocp
            Player
            Playout
            Server
            SignalREngine
            Transient
            DatabaseTasks
            [Event]
            File
            IMyriadConnectionCallbackSr_AddToLog
            Me_
            MediaImport
            MediaItem
            Myriad6ResRemoteServer
            MyriadPlayout
            NormalOrDefault
            Play
            RESTApi
            RemoteAccess
            RemoteDataChanging
            Schedule
            Scheduler
            SignalR
            SourceRES
            Attributes
            Computer
            Erinyes
            MyriadRemote
            ScheduleRules
            StationEngine
            ClientConnection
            WebConnection
        End Enum

        Public Property SourceType As SourceTypeEnum
        Public Property Heading As String
        Public Property Text As String
        Public Property DateUtc As Date

        Public Sub New(sourceType As SourceTypeEnum, heading As String, text As String)
            Me.SourceType = sourceType
            Me.Heading = If(heading, "")
            Me.Text = If(text, "")
            DateUtc = Date.UtcNow
        End Sub

        Public Overrides Function ToString() As String
            Dim line = $"{DateUtc.ToLocalTime():yyyy-MM-dd HH:mm:ss} [{SourceType}]"
            If Heading > "" Then line &= " " & Heading & ":"
            Return line & " " & Text
        End Function

    End Structure

End Namespace

Namespace GaldeLio.Common6

    Partial Public Class AppLog

        <Flags>
        Public Enum FileFlags
            None = 0
            LogFile = 1
            ErrorFile = 2
            SystemEvents = 4
            Daily = 8
            Append = 16
            [Date] = 32
            StandardDebugLogging = 1 Or 2
            [Error] = 2
            UserSessionHistory = 64
            IncludeCurrent = 128
            IncludeArchived = 256
            Station = 128
            Driver = 256
        End Enum

        Public Event ItemAdded(sender As AppLog, item As AppLogItemStruct)

        Private ReadOnly _Items As New List(Of AppLogItemStruct)
        Private _LogFileName As String

        Public ReadOnly Property Items As List(Of AppLogItemStruct)
            Get
                SyncLock _Items
                    Return _Items.ToList()
                End SyncLock
            End Get
        End Property

        ''' <summary>With LogFile set, later items are also appended to AppLog.txt in the folder.</summary>
        Public Sub SetupLogging(basePath As String, subFolder As String, flags As FileFlags, Optional silentMode As Boolean = False)
            If String.IsNullOrEmpty(basePath) OrElse (flags And FileFlags.LogFile) = 0 Then Exit Sub
            Try
                Dim folder = If(String.IsNullOrEmpty(subFolder), basePath, Path.Combine(basePath, subFolder))
                Directory.CreateDirectory(folder)
                _LogFileName = Path.Combine(folder, "AppLog.txt")
            Catch ex As Exception
                ___BRDebug.ReportError("setting up the application log", ex, silentMode)
            End Try
        End Sub

        Public Sub Add(item As AppLogItemStruct)
            SyncLock _Items
                _Items.Add(item)
                If _LogFileName IsNot Nothing Then
                    Try
                        File.AppendAllText(_LogFileName, item.ToString() & Environment.NewLine)
                    Catch ex As IOException
                    End Try
                End If
            End SyncLock
            RaiseEvent ItemAdded(Me, item)
        End Sub

        Public Sub Add(sourceType As AppLogItemStruct.SourceTypeEnum, heading As String, Optional text As String = "")
            If text = "" Then
                Add(New AppLogItemStruct(sourceType, "", heading))
            Else
                Add(New AppLogItemStruct(sourceType, heading, text))
            End If
        End Sub

    End Class

End Namespace
