' Two SignalR hub calls for remote output-configuration management. One builds a blank
' output-settings object, either loaded from a custom .ini file or chosen by output type. The
' other lists station log file names. Both first resolve the caller's remote connection from the
' SignalR connection id and mark a message as received. Then they check, in order, that a station
' is selected, that the station allows remote OCP management, and that the user is logged in.
' Every outcome, errors included, is returned inside an ObjectResult rather than thrown.
Imports GaldeLio.Common6
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadDatabaseCore6.OCP.Outputs
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Helpers
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.Directory6


Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)
    Implements IOcpSr

#Region "Remote Connections - OCP"

    ''' <summary>
    ''' The optional reference names a custom output template and takes priority over outputType.
    ''' OutputType must still be a defined enum value, because it is validated before the reference
    ''' is examined.
    ''' </summary>
    Public Async Function GetNewOCPOutputSettings(stationId As Integer, outputType As OCP.OutputTypeEnum,
                                                  outputTypeReference As String) As Threading.Tasks.Task(Of ObjectResult(Of OcpOutputSettingsBase)) Implements IOcpSr.GetNewOCPOutputSettings
        ' Awaiting an already completed task only meets the Async signature, so the body runs
        ' synchronously on the caller's thread.
        Await Threading.Tasks.Task.CompletedTask

#If DEBUG Then
            Logging.AddToSignalRLog($"GetNewOCPOutputSettings called for {stationId}/{outputType.ToEnglish}/{outputTypeReference}")
#End If
        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With remoteConnection
                .UpdateMessageReceivedDate()
                ' A negative id means "use the connection's station", so passing -1 picks up
                ' .StationId. A second negative value means no station is selected at all.
                If stationId < 0 Then stationId = .StationId
                If stationId < 0 Then
                    Dim errorMessage = DatabaseResources.NoStationSelectedText
#If DEBUG Then
                    Logging.AddToSignalRLog($"GetNewOCPOutputSettings error: {errorMessage}")
#End If
                    Return New GaldeLio.Common6.ObjectResult(Of OcpOutputSettingsBase)(Nothing, DatabaseResources.NoStationSelectedText)
                End If
                If Not .CanRemoteManageOcp Then
#If DEBUG Then
                        Logging.AddToSignalRLog($"GetNewOCPOutputSettings error: Does not have CanRemoteManageOcp feature")
#End If
                    Return New GaldeLio.Common6.ObjectResult(Of OcpOutputSettingsBase)(Nothing,
                                                                                        RESStringResources.StationNotEnabledForRemoteOCPManagementText)
                End If
                ' A connection without a directory database or without directory permissions is
                ' treated as not logged in.
                If .DirectoryDatabase Is Nothing OrElse .MyriadUser?.DirectoryPermissions Is Nothing Then
#If DEBUG Then
                        Logging.AddToSignalRLog($"GetNewOCPOutputSettings error: Not logged in")
#End If
                    Return New GaldeLio.Common6.ObjectResult(Of OcpOutputSettingsBase)(Nothing, GeneralResources.NotLoggedInText)
                End If
                If Not System.Enum.IsDefined(GetType(OutputTypeEnum), outputType) Then
#If DEBUG Then
                        Logging.AddToSignalRLog($"GetNewOCPOutputSettings error: Invalid Output Type")
#End If
                    Return New GaldeLio.Common6.ObjectResult(Of OcpOutputSettingsBase)(Nothing, GeneralResources.InvalidOutputTypeErrorText)
                End If
                Try
                    ' The comparison is true only for a non-empty reference, since VB compares
                    ' Nothing as an empty string. Empty or Nothing falls through to the type-based
                    ' defaults below.
                    If outputTypeReference > "" Then
                        ' The custom templates folder sits next to the running assembly and is
                        ' made absolute, so it can be compared as a prefix.
                        Dim customOutputsFolder = IO.Path.GetFullPath(IO.Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location), "CustomOutputs"))
                        ' The reference is joined to the folder, ".ini" is appended and the result
                        ' is normalised. For example, "MyOutput" becomes "<folder>\MyOutput.ini",
                        ' while "..\x" normalises to a path outside the folder.
                        Dim customOutputFile = IO.Path.GetFullPath(IO.Path.Combine(customOutputsFolder, outputTypeReference) & ".ini")
                        ' The folder is compared with exactly one trailing separator, ignoring
                        ' case. Only files under CustomOutputs are accepted, and a sibling folder
                        ' such as "CustomOutputsOld" does not match the prefix.
                        If Not customOutputFile.StartsWith(customOutputsFolder.TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar,
                                                           StringComparison.OrdinalIgnoreCase) Then
                            Return New GaldeLio.Common6.ObjectResult(Of OcpOutputSettingsBase)(Nothing, GeneralResources.InvalidOutputTypeErrorText)
                        End If
                        ' CreateFromFile decides the concrete settings type from the file's
                        ' contents, so the result may be any OcpOutputSettingsBase subclass.
                        Dim newValue = CreateFromFile(customOutputFile)
                        If TypeOf newValue Is HttpOutputSettings Then
                            With CType(newValue, HttpOutputSettings)
                                ' For HTTP templates, a URL containing the API key placeholder,
                                ' matched without regard to case, is filled with the station's
                                ' stored key. A Nothing URL is treated as empty.
                                If If(.Url, "").IndexOf("<ASK_broadcast.radio API Key>", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                                    ' This uses remoteConnection explicitly, because inside the
                                    ' inner With block the leading dot refers to the
                                    ' HttpOutputSettings object. A missing database, station or
                                    ' key yields "".
                                    Dim apiKey = If(remoteConnection.MyriadDatabase?.GetStationInfo(stationId)?.BRApiKey, "")
                                    ' If no key is stored, the placeholder is left in the URL
                                    ' unchanged.
                                    If apiKey > "" Then .Url = .Url.Replace("<ASK_broadcast.radio API Key>", apiKey)
                                End If
                            End With
                        End If
                        Return New GaldeLio.Common6.ObjectResult(Of OcpOutputSettingsBase)(newValue)
                    End If
                    Select Case outputType
                        Case OutputTypeEnum.GaldeLio
                            Dim brSetting As New GaldeLioOutputSettings
                            ' For this type the station's stored API key is copied into the new
                            ' settings, or "" if none is available.
                            brSetting.APIKey = If(.MyriadDatabase?.GetStationInfo(stationId)?.BRApiKey, "")
                            Return New GaldeLio.Common6.ObjectResult(Of OcpOutputSettingsBase)(brSetting)
                        Case OutputTypeEnum.DAB
                            Return New GaldeLio.Common6.ObjectResult(Of OcpOutputSettingsBase)(New DABOutputSettings)
                        Case OutputTypeEnum.ArqivaDAB
                            Return New GaldeLio.Common6.ObjectResult(Of OcpOutputSettingsBase)(New ArqivaDABOutputSettings)
                        Case OutputTypeEnum.DABIfy
                            Return New GaldeLio.Common6.ObjectResult(Of OcpOutputSettingsBase)(New DABifyOutputSettings)
                        Case OutputTypeEnum.File_Ftp
                            Return New GaldeLio.Common6.ObjectResult(Of OcpOutputSettingsBase)(New FileFtpOutputSettings)
                        Case OutputTypeEnum.Http_Post
                            Return New GaldeLio.Common6.ObjectResult(Of OcpOutputSettingsBase)(New HttpOutputSettings)
                        Case OutputTypeEnum.IpSerial
                            Return New GaldeLio.Common6.ObjectResult(Of OcpOutputSettingsBase)(New IpSerialOutputSettings)
                        ' Defined enum values with no case here are reported as unsupported rather
                        ' than given a default object.
                        Case Else
                            Return New GaldeLio.Common6.ObjectResult(Of OcpOutputSettingsBase)(Nothing,
                                    PlayoutStringResources.UnsupportedOutputTypeText)
                    End Select
                Catch ex As Exception
                    ' Failures while reading the template or building settings are logged to the
                    ' connection's log and returned as the exception inside the result.
                    .AddToLog(String.Format(PlayoutStringResources.FailedToCreateNewOutputValueText, ex),
                              AppLogItemStruct.SourceTypeEnum.System, RemoteLogging.LoggingLevelEnum.Error)
                    Return New GaldeLio.Common6.ObjectResult(Of OcpOutputSettingsBase)(ex)
                End Try
            End With
        Catch teapot As Exception
            ' Any exception escaping the inner handling, including one from resolving the
            ' connection, is reported as a connection-lookup failure.
            ___DebugMode.ReportError(sender:=Nothing, RESStringResources.CouldntFindConnectionErrorText,
                                     exception:=teapot, showMessageBox:=True)
            Return New GaldeLio.Common6.ObjectResult(Of OcpOutputSettingsBase)(teapot)
        End Try
    End Function

    ''' <summary>
    ''' Returns bare file names, without folders, of driver and station log files ending in
    ''' "-&lt;stationName&gt;.log". The stationName argument is not checked against the connection's
    ''' selected station; the code only requires that some station is selected.
    ''' </summary>
    Public Async Function ReadAvailableOCPStationLogs(stationName As String) As Threading.Tasks.Task(Of ObjectResult(Of List(Of String))) Implements IOcpSr.ReadAvailableOCPStationLogs
        Await Threading.Tasks.Task.CompletedTask
        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With remoteConnection
                .UpdateMessageReceivedDate()
                ' Unlike GetNewOCPOutputSettings, there is no parameter fallback here: the
                ' connection itself must have a station selected.
                If .StationId < 0 Then
                    Dim errorMessage = DatabaseResources.NoStationSelectedText
#If DEBUG Then
                    Logging.AddToSignalRLog($"ReadAvailableOCPStationLogs error: {errorMessage}")
#End If
                    Return New GaldeLio.Common6.ObjectResult(Of List(Of String))(Nothing, DatabaseResources.NoStationSelectedText)
                End If
                If Not .CanRemoteManageOcp Then
#If DEBUG Then
                        Logging.AddToSignalRLog($"ReadAvailableOCPStationLogs error: Does not have CanRemoteManageOcp feature")
#End If
                    Return New GaldeLio.Common6.ObjectResult(Of List(Of String))(Nothing,
                                                                                        RESStringResources.StationNotEnabledForRemoteOCPManagementText)
                End If
                If .DirectoryDatabase Is Nothing OrElse .MyriadUser?.DirectoryPermissions Is Nothing Then
#If DEBUG Then
                        Logging.AddToSignalRLog($"ReadAvailableOCPStationLogs error: Not logged in")
#End If
                    Return New GaldeLio.Common6.ObjectResult(Of List(Of String))(Nothing, GeneralResources.NotLoggedInText)
                End If
                .AddToLog(String.Format(PlayoutStringResources.ReadingAvailableOCPLogFilesForStationValueText, stationName), AppLogItemStruct.SourceTypeEnum.System,
                          RemoteLogging.LoggingLevelEnum.Information)
                Try
                    ' The search covers the database's log folder, restricted to driver and
                    ' station log kinds. A Nothing result is treated as no files.
                    Dim allFiles = AppLog.GetAllFiles(.MyriadDatabase.FileLocations.GetLogPath(), Nothing,
                                                      AppLog.FileFlags.Driver Or AppLog.FileFlags.Station, Nothing)
                    Dim ourFiles = New List(Of String)
                    If allFiles IsNot Nothing Then
                        For Each logPathAndName In allFiles
                            ' The suffix match is case-sensitive. For station "Main", a file named
                            ' "x-Main.log" is included, but "x-main.log" and "x-Main2.log" are
                            ' not.
                            If logPathAndName.EndsWith($"-{stationName}.log") Then ourFiles.Add(IO.Path.GetFileName(logPathAndName))
                        Next
                    End If
                    Return New GaldeLio.Common6.ObjectResult(Of List(Of String))(ourFiles)
                Catch ex As Exception
                    ' Any failure while listing files is logged with the full exception text and
                    ' returned inside the result instead of an empty list.
                    .AddToLog(String.Format(PlayoutStringResources.FailedToReadOCPLogItemsValueText, ex.ToString),
                              AppLogItemStruct.SourceTypeEnum.System, RemoteLogging.LoggingLevelEnum.Error)
                    Return New GaldeLio.Common6.ObjectResult(Of List(Of String))(ex)
                End Try
            End With
        Catch teapot As Exception
            ' This mirrors the outer handler above: any unexpected exception is reported as a
            ' connection-lookup error and wrapped in the result.
            ___DebugMode.ReportError(sender:=Nothing, RESStringResources.CouldntFindConnectionErrorText,
                                     exception:=teapot, showMessageBox:=True)
            Return New GaldeLio.Common6.ObjectResult(Of List(Of String))(teapot)
        End Try
    End Function

#End Region

End Class
