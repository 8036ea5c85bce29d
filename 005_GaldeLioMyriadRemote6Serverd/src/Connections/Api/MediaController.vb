' Serves Web API endpoints for media: reporting the progress of a background conversion by GUID,
' starting or joining the creation of a preview file for a media item, and returning a media
' item's image bytes or image details. CreateMediaPreviewFile validates the request and resolves
' the caller's session. It then asks the conversion manager about a key built from media ID, file
' part and format. A new conversion runs on a background task that feeds converter events into
' that manager, so the client polls GetConversionProgress with the returned GUID. The image
' endpoints read through the edit engine's internal database and count calls on a metrics watcher
' owned by one shared instance. Nested types hide scheduling settings from JSON import parameters,
' pair a GUID result with a media ID, and describe multipart upload parameters to Swagger.
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.IlmClient
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.DataLocations
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.MediaImage
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports GaldeLio.Multimedia6
Imports GaldeLio.Multimedia6.AudioDeviceInfo
Imports System.IO.File
Imports GaldeLio.MyriadDatabaseCore6.ImporterGroups
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Threading
Imports System.Threading.Tasks
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports Newtonsoft.Json
Imports GaldeLio.IlmClient.Models
Imports GaldeLio.SmoothStream6
Imports GaldeLio.Multimedia6.AudioFormat
Imports Swashbuckle.Swagger
Imports System.Web.Http.Description
Namespace Connections.Api
Partial Public Class MediaController : Inherits ApiController
    ''' <summary>
    ''' Each override only adds JsonIgnore and forwards to MyBase. Serialised import parameters
    ''' therefore leave out the check type, the collapsed state and the check timings, while the
    ''' base behaviour stays the same.
    ''' </summary>
    Public Class MediaImportParams : Inherits GroupSettings

        <JsonIgnore>
        Public Overrides Property CheckType As CheckTypeEnum
            Get
                Return MyBase.CheckType
            End Get
            Set(value As CheckTypeEnum)
                MyBase.CheckType = value
            End Set
        End Property
        <JsonIgnore>
        Public Overrides Property IsCollapsed As Boolean
            Get
                Return MyBase.IsCollapsed
            End Get
            Set(value As Boolean)
                MyBase.IsCollapsed = value
            End Set
        End Property
        <JsonIgnore>
        Public Overrides Property CheckAtDaily As TimeSpan
            Get
                Return MyBase.CheckAtDaily
            End Get
            Set(value As TimeSpan)
                MyBase.CheckAtDaily = value
            End Set
        End Property
        <JsonIgnore>
        Public Overrides Property CheckAtHourly As TimeSpan
            Get
                Return MyBase.CheckAtHourly
            End Get
            Set(value As TimeSpan)
                MyBase.CheckAtHourly = value
            End Set
        End Property

        <JsonIgnore>
        Public Overrides Property CheckInterval As TimeSpan
            Get
                Return MyBase.CheckInterval
            End Get
            Set(value As TimeSpan)
                MyBase.CheckInterval = value
            End Set
        End Property

    End Class
    ''' <summary>
    ''' Assigned only by the constructor overload called with True. On ordinary instances it stays
    ''' Nothing, so endpoints reach the watcher through SharedInstance.
    ''' </summary>
    Friend SharedMetrics As Metrics.ObjectWatcher
    ''' <summary>
    ''' Created once for the type with isSharedInstance True; it is the one instance whose
    ''' SharedMetrics is set.
    ''' </summary>
    Private Shared ReadOnly SharedInstance As New MediaController(True)
    ''' <summary>
    ''' Parameterless constructor for ordinary controller instances; it leaves SharedMetrics as
    ''' Nothing.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(isSharedInstance As Boolean)
        MyBase.New
        If isSharedInstance Then
            SharedMetrics = New Metrics.ObjectWatcher(Me, True, True)
        End If
    End Sub

    Private Shared _LastFullMediaCountUtc As Date?
    Private Shared ReadOnly FindMediaIdLock As New SemaphoreSlim(1, 1)
    ''' <summary>
    ''' Decides whether the stored source file can be sent as it is instead of a preview file.
    ''' Without a database, or for any part other than whole Audio, it returns False, so the caller
    ''' goes on to check the preview file. A request for the Original format always returns True.
    ''' </summary>
    Private Function GetReturnOriginal(database As MyriadDatabase, sourceFileFormat As AudioFormat.FormatTypeEnum, filePart As FilePartFlags, format As TransferFormatEnum) As Boolean
        If database Is Nothing Then
            Return False
        End If

        If filePart <> FilePartFlags.Audio Then
            Return False
        End If

        'else they want audio
        If format = TransferFormatEnum.Original Then
            Return True
        End If
        ' An AAC source is returned as it is when Compressed is asked for, or when the database
        ' does not use the preview audio format. For example, AAC with Compressed gives True,
        ' while an MP3 source with Compressed falls through to False.
        If sourceFileFormat = AudioFormat.FormatTypeEnum.Aac AndAlso (format = TransferFormatEnum.Compressed Or Not database.DatabaseSettings.Media.UsePreviewAudioFormat) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' The size comes from the registry, and 4 * 1024 * 1024 = 4,194,304 bytes is passed as the
    ''' default. The value is read again for each conversion, so a changed setting applies to the
    ''' next conversion without a restart.
    ''' </summary>
    Private Function GetStagingReceiveBufferSize() As Integer
        Dim defaultValue As Integer = 4 * 1024 * 1024
        Dim buffersize = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, SharedSettings.SharedHkcuRegistryKeyBase, "ResReceiveStagingWriteBufferSize", defaultValue)
        Append($"Buffersize from {SharedSettings.SharedHkcuRegistryKeyBase}\ResReceiveStagingWriteBufferSize: {buffersize}", DebugMode.Verbose, DebugIndent.None)
        Return buffersize
    End Function

    ''' <summary>
    ''' A GUID that does not parse becomes a 400 response. Otherwise it wraps whatever status the
    ''' conversion manager holds for that GUID; clients poll this with the ConversionGuid from
    ''' CreateMediaPreviewFile.
    ''' </summary>
    <HttpGet>
    <ApiExplorerSettings(IgnoreApi:=True)>
    Public Function GetConversionProgress(conversionGuid As String) As ObjectResult(Of ConversionProgress)
        Dim parsedGuid As Guid

        If Not Guid.TryParse(conversionGuid, parsedGuid) Then
            Dim r As New HttpResponseMessage(HttpStatusCode.BadRequest) With {
                    .Content = New StringContent(MyriadDatabaseCore6.My.Resources.RemoteResources.MissingOrInvalidConversionGUIDText)
                }
            Throw New HttpResponseException(r)
        End If

        Return New ObjectResult(Of ConversionProgress)(ConversionManager.GetStatusFromGuid(parsedGuid))

    End Function

    ''' <summary>
    ''' Returns at once with RequiresConversion and ConversionGuid. Any transcoding it starts keeps
    ''' running on a background task after the response is sent.
    ''' </summary>
    <HttpPost>
    <ApiExplorerSettings(IgnoreApi:=True)>
    Public Function CreateMediaPreviewFile(<FromUri> sessionId As String, <FromUri> mediaId As Integer, <FromUri> format As TransferFormatEnum,
                                              <FromUri> filePart As FilePartFlags) As ObjectResult(Of CreateMediaFilePreviewStatus)
        EnterMethod2(DebugMode.Verbose, "", "CreateMediaPreviewFile", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\WebControllers\MediaController.vb", 1165)

        Dim connection As RemoteConnection = Nothing
        ' A zero or negative ID is rejected with 400 before any session lookup.
        If mediaId <= 0 Then
            Dim r As New HttpResponseMessage(HttpStatusCode.BadRequest) With {
                    .Content = New StringContent(MyriadMediaEngineCore6.My.Resources.MediaResources.MissingOrInvalidMediaIdText)
                }
            Throw New HttpResponseException(r)
        End If

        ' Subtitles are rejected here. Other flags outside Intro, Outro and Audio are rejected by
        ' Case Else further down.
        If filePart = FilePartFlags.Subtitles Then
            Dim r As New HttpResponseMessage(HttpStatusCode.BadRequest) With {
                    .Content = New StringContent(MyriadDatabaseCore6.My.Resources.RemoteResources.InvalidFilePartText)
                }
            Throw New HttpResponseException(r)
        End If

        ' Any exception from the session lookup or the activity update is reported as 401. The
        ' exception's detail is not passed on.
        Try
            connection = RemoteConnectionManager.GetFromSessionId(sessionId)
            connection.UpdateMessageReceivedDate()

        Catch ex As Exception
            Dim r As New HttpResponseMessage(HttpStatusCode.Unauthorized) With {
                    .Content = New StringContent(Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
                }
            Throw New HttpResponseException(r)
        End Try
        Append2(___BRDebug.DebugMode, $"{connection.MyriadUser.LoginName} requested prepare of Media {mediaId}:Part:{filePart} Fmt:{format}")
        connection.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.PreparingMediaFileValueText, mediaId.ToInvariantString, filePart), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Information)
        Dim database As MyriadDatabase = connection.MyriadDatabase

        Dim response As New CreateMediaFilePreviewStatus

        Try
            Select Case filePart
                Case FilePartFlags.Intro, FilePartFlags.Outro, FilePartFlags.Audio
                    ' Compressed is allowed only for the whole Audio part. This 400 reaches the
                    ' client unchanged because the HttpResponseException handler below rethrows
                    ' it.
                    If filePart <> FilePartFlags.Audio AndAlso format = TransferFormatEnum.Compressed Then
                        Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.BadRequest) With {.Content = New StringContent(MyriadDatabaseCore6.My.Resources.RemoteResources.CannotDownloadPartOfMediaIfCompressedHighErrorText)})
                    End If

                    ' The key combines media ID, part and format, so requests for the same
                    ' combination ask about the same conversion entry.
                    Dim key = ConversionManager.GetConversionKey(mediaId, filePart, format)
                    Dim conversion = ConversionManager.GetStatusFromKey(key)
                    Dim toTranscode As Boolean = False
                    ' With no conversion under way, the source format is taken from the audio
                    ' location's file extension. If the original can be sent, RequiresConversion
                    ' stays False and no GUID is set. Otherwise a conversion is needed only when
                    ' the preview file is missing or out of date.
                    If conversion Is Nothing Then
                        Dim sourceFileFormat = database.Media.ReadItemLocation(mediaId, LocationTypeEnum.Audio, True).GetAudioFormatTypeFromFileExtension
                        If Not GetReturnOriginal(connection.MyriadDatabase, sourceFileFormat, filePart, format) Then
                            response.RequiresConversion = Not database.Media.CheckPreviewFileExistsAndIsUpToDate(mediaId, filePart, format)
                            If response.RequiresConversion Then toTranscode = True
                        End If
                    Else
                        ' A conversion for this key already exists, so its GUID is returned and no
                        ' second conversion is started.
                        response.RequiresConversion = True
                        response.ConversionGuid = conversion.GUID.ToString()
                    End If

                    If toTranscode Then
                        connection.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.MediaItemValueRequiresPreviewFileCreationText, mediaId.ToInvariantString, filePart), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Information)
                        ' Registers or fetches the conversion for this key. Its GUID is what the
                        ' client passes to GetConversionProgress.
                        conversion = ConversionManager.GetOrAdd(key)
                        response.ConversionGuid = conversion?.GUID.ToString()
                        ' Task.Run lets the response return without waiting. The lambda captures
                        ' connection, database, conversion and mediaId for use after the request
                        ' ends.
                        Task.Run(
                                Sub()
                                    Dim bufferSize = GetStagingReceiveBufferSize()

                                    Dim lastProgress As Single = 0
                                    Dim updateInterval = 1.0
                                    Dim watch As Stopwatch = Nothing
                                    Dim conversionError As String = Nothing
                                    ' Keeps any non-blank error in conversionError so it is still
                                    ' there when ConvertMedia returns. It then pushes the progress
                                    ' to the conversion manager and notifies the client through
                                    ' ReportConversionRateChanged.
                                    Dim updateProgress =
                                        Sub(progress As Single, errorMessage As String)
                                            If Not String.IsNullOrWhiteSpace(errorMessage) Then conversionError = errorMessage
                                            If progress <= lastProgress + updateInterval AndAlso progress >= 100 AndAlso Not String.IsNullOrWhiteSpace(errorMessage) Then Return
                                            lastProgress = progress
                                            Append($"Progress for PreviewMedia({mediaId}){vbTab}{conversion.GUID} at{vbTab}{progress}")
                                            ConversionManager.Update(conversion, progress, watch, errorMessage)
                                            RemoteEventHandlers.ReportConversionRateChanged(connection, conversion)
                                        End Sub
                                    ' The converter belongs to the shared database and raises
                                    ' events for every item it converts. Filtering on mediaId
                                    ' keeps other items' progress off this conversion, and the
                                    ' handlers are removed once this conversion has ended.
                                    Dim errorHandler As ImportConverter.ConversionErrorEventHandler = Sub(sender, convArgs) If convArgs.ConversionProgress.MediaId = mediaId Then updateProgress(0, convArgs.ConversionProgress.ErrorMessage)
                                    ' Both the completion and overall handlers report progress 0.
                                    ' The conversion is only marked complete after ConvertMedia
                                    ' returns.
                                    Dim completeHandler As ImportConverter.ConversionCompleteEventHandler = Sub(sender, convArgs) If convArgs.ConversionProgress.MediaId = mediaId Then updateProgress(0, Nothing)
                                    Dim overallHandler As ImportConverter.OverallEventHandler = Sub(sender As Object, e As ImportConverter.OverallEventArgs) If e.Converted = mediaId Then updateProgress(0, Nothing)
                                    ' The handlers are attached before ConvertMedia starts so that
                                    ' no event from this run is missed. The Finally block detaches
                                    ' them even when the converter throws, so the closures do not
                                    ' stay on the shared converter.
                                    AddHandler database.ImportConverter.ConversionError, errorHandler
                                    AddHandler database.ImportConverter.ConversionComplete, completeHandler
                                    AddHandler database.ImportConverter.Overall, overallHandler
                                    Try
                                        ' The stopwatch starts just before the conversion, so the
                                        ' elapsed time that is logged and stored covers only
                                        ' ConvertMedia.
                                        watch = Stopwatch.StartNew
                                        Append($"Staring Conversion of {mediaId}:{filePart} to {format.ToString}")
                                        Append($"Buffer Size:{bufferSize}")
                                        Append($"Update Interval:{updateInterval}")
                                        ' The code after this call runs only once it returns,
                                        ' which is why the completion steps below follow it.
                                        database.ImportConverter.ConvertMedia(mediaId, filePart, format, bufferSize)
                                        watch.Stop()
                                        connection.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.MediaItemValuePreviewFileCreatedInNEllapsedTimeText, mediaId.ToInvariantString, watch.Elapsed.ToFriendlyElapsedString(1)))
                                        Append($"Media: {mediaId} File: {filePart} converted in {watch.Elapsed.ToFriendlyElapsedString(1)}")

                                        ' Keep any error the converter reported, record the timing,
                                        ' and only then mark the conversion complete and report it.
                                        ' A client that sees the completion will then also see the
                                        ' final error and elapsed time.
                                        conversion.SetError(If(conversionError, String.Empty))
                                        conversion.SetWatch(watch)
                                        conversion.Update(mediaId, 0)
                                        conversion.SetAsComplete()
                                        RemoteEventHandlers.ReportConversionRateChanged(connection, conversion)
                                    Catch ex As Exception
                                        ' A converter that throws ends the conversion as failed, so
                                        ' a client polling its progress sees it end.
                                        AppendException2(ex)
                                        conversion.SetError(ex.Message)
                                        conversion.SetAsComplete()
                                        RemoteEventHandlers.ReportConversionRateChanged(connection, conversion)
                                    Finally
                                        RemoveHandler database.ImportConverter.ConversionError, errorHandler
                                        RemoveHandler database.ImportConverter.ConversionComplete, completeHandler
                                        RemoveHandler database.ImportConverter.Overall, overallHandler
                                    End Try
                                End Sub)
                    ElseIf String.IsNullOrWhiteSpace(response.ConversionGuid) Then
                        ' No conversion was started and no GUID was set: either the original file
                        ' can be sent or the preview file is already up to date.
                        connection.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.MediaItemValueAlreadyHasUpToDatePreviewText, mediaId.ToInvariantString, filePart), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Information)
                    Else
                        ' A GUID without a new transcode means this request joined a conversion
                        ' that is already running.
                        connection.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.MediaItemValueCurrentlyBeingConvertedToPreviewText, mediaId.ToInvariantString, filePart), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Information)
                    End If

                    ' The result is returned while any conversion may still be running; its
                    ' completion reaches the client only through progress reports.
                    Return New ObjectResult(Of CreateMediaFilePreviewStatus)(response)

                Case Else
                    ' Any other value, including combined flags, falls here and is answered with
                    ' 400.
                    Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.BadRequest) With {.Content = New StringContent(MyriadDatabaseCore6.My.Resources.RemoteResources.AudioFilePartNotSupportedErrorText)})

            End Select
        Catch ex As HttpResponseException
            ' Rethrowing keeps the 400 and 401 responses built above, instead of wrapping them in
            ' the 500 below.
            Throw
        Catch ex As Exception
            ' Other failures are written to the debug log and the session log, then returned as
            ' 500 with the exception message as the body.
            AppendException2(ex)
            connection.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.FailedToPrepareMediaFileErrorText, mediaId.ToInvariantString, filePart, ex.Message), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Error)
            Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.InternalServerError) With {.Content = New StringContent(ex.Message)})
        Finally
            ExitMethod2(DebugMode.Verbose, "", "CreateMediaPreviewFile", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\WebControllers\MediaController.vb", 1281)
        End Try
    End Function

    <HttpGet>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
    Public Function ReadMediaImage(mediaId As Integer, imageType As MediaImage.ImageTypeEnum) As ObjectResult(Of Byte())
        ' Reads through the edit engine's internal database rather than a session's database. It
        ' returns the raw bytes of the image file for the given image type, looked up from the
        ' Audio location with index 0.
        EnterMethod2(DebugMode.Verbose, $"mediaId: {mediaId}, imageType: {imageType}", "ReadMediaImage", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\WebControllers\MediaController.vb", 2162)
        ' Each call increments the ReadMediaImage counter in the RESTCount group on the shared
        ' watcher.
        SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "ReadMediaImage")
        ' An unknown media ID gives a result with FailMessage set rather than an HTTP error
        ' status.
        If Not RemoteEditEngine.Current.InternalMyriadDatabase.IsMediaIdValid(mediaId) Then
            ReportError(Nothing, "Invalid media ID", Nothing, True, False)
            Return New ObjectResult(Of Byte()) With {.FailMessage = "invalid Media ID"}
        End If

        Try
            Dim filename As String = RemoteEditEngine.Current.InternalMyriadDatabase.Media.GetMediaItemImageFilename(mediaId, LocationTypeEnum.Audio, 0, imageType)
            Dim data As Byte() = Nothing
            ' A missing file still gives a successful result whose data is Nothing. The client
            ' tells the two cases apart by the null payload.
            If CheckFileExists(filename) Then
                data = File.ReadAllBytes(filename)
            End If
            Append2(___BRDebug.DebugMode, $"Result: {(data IsNot Nothing).ToString}")
            Return New ObjectResult(Of Byte())(data)
        Catch ex As Exception
            ReportError(Nothing, "couldn't find connection", ex, True, False)
            ' Exceptions are returned inside the result object rather than thrown, so the HTTP
            ' call itself still succeeds.
            Return New ObjectResult(Of Byte())(ex)
        Finally
            ExitMethod2(DebugMode.Verbose, "", "ReadMediaImage", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\WebControllers\MediaController.vb", 2188)
        End Try
    End Function

    <HttpGet>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
    Public Function ReadMediaImageInfo(mediaId As Integer, Optional imageNumber As Integer = 1) As ObjectResult(Of MediaImage)
        EnterMethod2(DebugMode.Verbose, $"mediaId: {mediaId}, imageNumber: {imageNumber}", "ReadMediaImageInfo", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\WebControllers\MediaController.vb", 2195)
        SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "ReadMediaImageInfo")
        If Not RemoteEditEngine.Current.InternalMyriadDatabase.IsMediaIdValid(mediaId) Then
            ReportError(Nothing, "Invalid media ID", Nothing, True, False)
            Return New ObjectResult(Of MediaImage) With {.FailMessage = "invalid Media ID"}
        End If

        Try
            Dim result As ObjectResult(Of MediaImage) = RemoteEditEngine.Current.InternalMyriadDatabase.Media.ReadItemImage(mediaId, imageNumber)
            ' The null-conditional check covers both a Nothing result and a result with no image,
            ' and only a real image has its locations stripped.
            If result?.Result IsNot Nothing Then
                SanitiseMediaImage(result.Result)
            End If
            Return result
        Catch ex As Exception
            ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of MediaImage)(ex)
        Finally
            ExitMethod2(DebugMode.Verbose, "", "ReadMediaImageInfo", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\WebControllers\MediaController.vb", 2219)
        End Try
    End Function

    ''' <summary>
    ''' Replaces each location that is not empty with its file name alone, so "folder\sub\123.jpg"
    ''' becomes "123.jpg" and no server directory path is sent. In VB a Nothing string compares
    ''' equal to "", so Nothing and empty values both skip the replacement.
    ''' </summary>
    Private Sub SanitiseMediaImage(image As MediaImage)
        If image.Location > "" Then
            image.Location = Path.GetFileName(image.Location)
        End If
        If image.MediumThumbnailLocation > "" Then
            image.MediumThumbnailLocation = Path.GetFileName(image.MediumThumbnailLocation)
        End If
        If image.SmallThumbnailLocation > "" Then
            image.SmallThumbnailLocation = Path.GetFileName(image.SmallThumbnailLocation)
        End If
    End Sub

    Public Class ImportListFileParams
        Public Property Filename As String
        Public Property ImportSongs As Boolean
        Public Property ImportLinks As Boolean
    End Class
    ''' <summary>
    ''' Adds MediaId to a GuidResult. Only the constructor that takes a Guid sets it; the others
    ''' forward the empty, failure and copy forms to the base and leave MediaId at 0.
    ''' </summary>
    Public Class UploadAndImportResult : Inherits GuidResult

        Public Property MediaId As Integer

        Public Sub New(result As Guid, mediaId As Integer)
            MyBase.New(result)
            Me.MediaId = mediaId
        End Sub

        Public Sub New()
            MyBase.New
        End Sub

        Public Sub New(failMessage As String, ex As Exception)
            MyBase.New(failMessage, ex)
        End Sub

        Public Sub New(fromResult As ResultBase)
            MyBase.New(fromResult)
        End Sub
    End Class

    ''' <summary>
    ''' A Swashbuckle operation filter applied to each operation while the Swagger document is
    ''' built. It adds the multipart content type and file parameters that the upload actions read
    ''' outside model binding.
    ''' </summary>
    Public Class AddFileParamTypes : Implements IOperationFilter

        Public Sub Apply(ByVal operation As Operation, ByVal schemaRegistry As SchemaRegistry, ByVal apiDescription As ApiDescription) _
            Implements IOperationFilter.Apply
            ' Media_UploadFile gets one required form-data file parameter named File.
            If operation.operationId = "Media_UploadFile" Then
                operation.consumes.Add("multipart/form-data")

                operation.parameters.Add(New Parameter() With {.name = "File", .type = "file", .in = "formData", .required = True})

            End If
            If operation.operationId = "Media_UploadAndImport" Then
                ' For this operation the lists are created when absent before anything is added.
                If operation.consumes Is Nothing Then
                    operation.consumes = New List(Of String)
                End If
                operation.consumes.Add("multipart/form-data")
                If operation.parameters Is Nothing Then operation.parameters = New List(Of Parameter)

                ' Adds file1 to file5. The expression i = 1 is a comparison, so only file1 is
                ' required and the other four are optional.
                For i = 1 To 5
                    operation.parameters.Add(New Parameter() With {.name = "file" & ToInvariantString(i), .type = "file", .in = "formData", .required = i = 1})
                Next

            End If
        End Sub

    End Class

End Class
End Namespace
