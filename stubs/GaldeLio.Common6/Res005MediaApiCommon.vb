' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the JSON, file and
' text helpers that part 005's media Web API (MediaController: updates, downloads, uploads, previews,
' transport files) calls. They do their work for real.
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json.Linq

Namespace GaldeLio.Common6

    Public Module Res005MediaApiJsonExtensions

        ''' <summary>Whether the JSON object holds a field of that name (any case, as Json.NET binds fields), whatever its value, null too.</summary>
        <Extension>
        Public Function JsonFieldExists(json As JObject, fieldName As String) As Boolean
            Return json IsNot Nothing AndAlso json.Property(fieldName, StringComparison.OrdinalIgnoreCase) IsNot Nothing
        End Function

    End Module

End Namespace

Namespace GaldeLio.Common6

    Partial Public Class ProgressClass
        Public Class CurrentProgressChangedEventArgs
            Inherits EventArgs
            ''' <summary>The progress reached, 0 to 100.</summary>
            Public Property CurrentProgress As Double
        End Class

        ''' <summary>Raised by whoever reports the work's progress (ReportCurrentProgress).</summary>
        Public Event CurrentProgressChangedEvent(sender As Object, e As CurrentProgressChangedEventArgs)

        Public Sub ReportCurrentProgress(progress As Double)
            RaiseEvent CurrentProgressChangedEvent(Me, New CurrentProgressChangedEventArgs With {.CurrentProgress = progress})
        End Sub
    End Class

End Namespace

Namespace GaldeLio.Common6

    Partial Public Module ModGeneral

        ''' <summary>The base address of the server's own Web API on a port ({0}).</summary>
        Public Const UrlWebApiFilesBasePath As String = "http://localhost:{0}/BrMyriadRES/v6/api/"

        ''' <summary>A query parameter to add to an address: "&amp;name=value" (the value escaped).</summary>
        Public Function ParameterToAPI(name As String, value As Object) As String
            Return "&" & name & "=" & Uri.EscapeDataString(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
        End Function

        ''' <summary>A parameter as path segments of an address: "/name/value" (the value escaped).</summary>
        Public Function ParameterToAPIPath(name As String, value As Object) As String
            Return "/" & name & "/" & Uri.EscapeDataString(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
        End Function

        ''' <summary>The file extension (no dot) of a media transfer format (part 005's TransferFormatEnum): compressed is MP3, a transport file ZIP, the rest WAV.</summary>
        Public Function GetExtension(transferFormat As Integer) As String
            Select Case transferFormat
                Case 1 : Return "mp3"
                Case 3 : Return "zip"
                Case Else : Return "wav"
            End Select
        End Function

    End Module

    ''' <summary>One download or upload of a path, for the statistics.</summary>
    Public Class PathStatItem
        Public Property Path As String = ""
        Public Property PathURL As String = ""
        Public Property BytesIn As Long
        Public Property BytesOut As Long
    End Class

    Partial Public Class Metrics
        Partial Public Class ObjectWatcher
            Private ReadOnly _PathStatLogs As New Concurrent.ConcurrentQueue(Of KeyValuePair(Of String, PathStatItem))

            ''' <summary>Records a path's transfer under the log's name.</summary>
            Public Sub AddPathStatLog(logName As String, item As PathStatItem)
                _PathStatLogs.Enqueue(New KeyValuePair(Of String, PathStatItem)(logName, item))
            End Sub

            ''' <summary>The transfers recorded under the log's name.</summary>
            Public Function ReadPathStatLog(logName As String) As List(Of PathStatItem)
                Return _PathStatLogs.Where(Function(e) e.Key = logName).Select(Function(e) e.Value).ToList
            End Function
        End Class
    End Class

    ''' <summary>The program's shared log, as a download hands it on.</summary>
    Public Class BluebirdSharedLogging
        Inherits AppLog
    End Class

    ''' <summary>The program's shared metrics, as a download hands them on.</summary>
    Public Class BluebirdSharedMetrics
        Inherits Metrics.ObjectWatcher

        Public Sub New(owner As Object)
            MyBase.New(owner)
        End Sub
    End Class

End Namespace
