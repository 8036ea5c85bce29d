' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the helpers part
' 005's start path and hub core call (MD5 of a password, drive space, the application log's user
' session files, result details, live metrics set-up). They do their plain work for real; no
' live-metrics service is reached.
Imports GaldeLio.MyriadMediaEngineCore6
Imports System.IO
Imports System.Security.Cryptography

Namespace GaldeLio.Common6

    Partial Public Module ModGeneral

        ''' <summary>The MD5 hash of the text (UTF-8) as lower-case hex.</summary>
        Public Function GetMD5CheckSum(text As String) As String
            Using md5 = System.Security.Cryptography.MD5.Create()
                Dim hash = md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(If(text, "")))
                Return String.Concat(hash.Select(Function(b) b.ToString("x2")))
            End Using
        End Function

        ''' <summary>The free, total and used space of the drive that holds the folder.</summary>
        Public Function GetDriveSpace(folder As String) As DriveSpaceInfo
            Dim info As New DriveSpaceInfo
            Try
                Dim drive As New DriveInfo(Path.GetPathRoot(Path.GetFullPath(folder)))
                info.FreeSpace = drive.AvailableFreeSpace
                info.TotalSpace = drive.TotalSize
            Catch ex As Exception
                ' An unknown or unreachable folder has no space to report.
            End Try
            Return info
        End Function

    End Module

    ''' <summary>A drive's free and total space in bytes.</summary>
    Public Class DriveSpaceInfo
        Public Property FreeSpace As Long
        Public Property TotalSpace As Long

        Public Function GetUsedSpace() As Long
            Return TotalSpace - FreeSpace
        End Function
    End Class

    ''' <summary>The general helpers under the name part 005's media code uses.</summary>
    Public NotInheritable Class General

        Public Shared Function GetTempFilename(folder As String, extension As String) As String
            Return ___BRGeneral.GetTempFilename(folder, extension)
        End Function

        Public Shared Function GetTempFilename(extension As String) As String
            Return ___BRGeneral.GetTempFilename(extension)
        End Function

    End Class

    Partial Public MustInherit Class ResultBase

        Private _ExceptionTypeName As String
        Private _ExceptionMessage As String

        ''' <summary>The failing exception's type name (or the name a remote result carried).</summary>
        Public Property ExceptionTypeName As String
            Get
                Return If(_ExceptionTypeName, Exception?.GetType.Name)
            End Get
            Set(value As String)
                _ExceptionTypeName = value
            End Set
        End Property

        ''' <summary>The failing exception's message (or the message a remote result carried).</summary>
        Public Property ExceptionMessage As String
            Get
                Return If(_ExceptionMessage, Exception?.Message)
            End Get
            Set(value As String)
                _ExceptionMessage = value
            End Set
        End Property

    End Class

    Partial Public Class BooleanResult

        Public ReadOnly Property IsSuccess As Boolean
            Get
                Return Success AndAlso Result
            End Get
        End Property

    End Class

    Partial Public Class AppLog

        ''' <summary>The log files in the folder whose names start with the user name.</summary>
        Public Shared Function GetAllFiles(folder As String, userName As String, flags As FileFlags, extension As String) As List(Of String)
            If String.IsNullOrEmpty(folder) OrElse Not Directory.Exists(folder) Then Return New List(Of String)
            Return Directory.GetFiles(folder, If(userName, "") & "*" & If(extension, "")).OrderBy(Function(f) f).ToList
        End Function

        ''' <summary>Each line of the log file as an item (an absent file has none).</summary>
        Public Shared Function ReadLogItems(fileName As String, silentMode As Boolean) As List(Of AppLogItemStruct)
            If Not File.Exists(fileName) Then Return New List(Of AppLogItemStruct)
            Return File.ReadAllLines(fileName).Select(Function(l) New AppLogItemStruct(AppLogItemStruct.SourceTypeEnum.None, "", l)).ToList
        End Function

    End Class

    Partial Public Class Metrics

        ''' <summary>Where live metrics would be sent (parts 001 and 005 name it through Metrics).</summary>
        Public Class InitLiveMetricsParams
            Public ReadOnly Property ConnectionString As String
            Public ReadOnly Property InstrumentationKey As String

            Public Sub New(connectionString As String, instrumentationKey As String)
                _ConnectionString = connectionString
                _InstrumentationKey = instrumentationKey
            End Sub
        End Class

        ''' <summary>Live metrics need their telemetry service, which is not reached from here.</summary>
        Public Shared Sub InitializeLiveMetrics(params As InitLiveMetricsParams)
        End Sub

    End Class

End Namespace
