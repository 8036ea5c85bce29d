' Stand-in for the maker's GaldeLio.MyriadRemote6.Core and GaldeLio.MyriadPlayoutCore6 libraries (not
' served by any registry): the hub contract members that part 005's media import pieces (ConnectionSr-Media
' .ImportMediaFileFromStaging, .ImportFromStagingByTask, .ImportTransportFile, .ImportSummaryAndMusic1,
' .RunMediaImport) implement, with the signatures they implement them with, and the client
' callback .RunMediaImport calls. Declarations only.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.MediaImportWizard
Imports GaldeLio.MyriadDatabaseCore6.Media.MassChange
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadPlayoutCore6.Connections.RES

    Partial Public Interface IMediaSr
        Function CreateMediaPeakFileByTask(mediaId As Integer, forcePeakFileScan As Boolean, callbackId As Integer) As Task(Of GuidResult)
        Function ImportMediaFileFromStaging(filename As String, mediaId As Integer, params As MyriadMedia.ImportMediaFileParams) As Task(Of ObjectResult(Of MediaItem))
        Function ImportMediaFileFromStagingByTask(filename As String, mediaId As Integer, params As MyriadMedia.ImportMediaFileParams, callbackId As Integer) As Task(Of GuidResult)
        Function ImportTransportFileFromStagingByTask(filename As String, mediaId As Integer, params As MyriadMedia.ImportTransportFileParams, callbackId As Integer) As Task(Of GuidResult)
        Function GetImportItemsSummary(stationId As Integer, filename As String, settings As RemoteMediaImporterSettings) As Task(Of ObjectResult(Of MediaImportSummary))
        Function GetMediaImportDestinationSummary(stationId As Integer, items As List(Of MediaImportItem), settings As RemoteMediaImporterSettings) As Task(Of ObjectResult(Of MediaImportSummary))
        Function RunMediaImport(stationId As Integer, items As List(Of MediaImportItem), settings As RemoteMediaImporterSettings) As Task(Of BooleanResult)
        Function GetMediaImportReportFilenames(stationId As Integer) As Task(Of ObjectResult(Of List(Of String)))
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IConnectionSr
        Function ImportTransportFileFromStaging(filename As String, mediaId As Integer, params As MyriadMedia.ImportTransportFileParams) As Task(Of ObjectResult(Of MediaItem))
        Function PreMassChangeCheck(attributesStationId As Integer, params As MassChangeMediaParams) As Task(Of BooleanResult)
    End Interface

    Partial Public Interface ICallbackSr
        ''' <summary>A property of an action of the progress display the client shows for callbackId changed.</summary>
        Sub ProgressPropertyChanged(callbackId As Integer, action As ProgressItem, e As ComponentModel.PropertyChangedEventArgs)
    End Interface

End Namespace
