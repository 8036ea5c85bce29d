' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): what
' part 005's station pieces read and write in a playout database: station attributes, station
' settings' scheduling part, station exports and connections, attribute types and the
' station list. No SQL Server runs here: what is written is kept in memory for the database's name
' (with the database's stations, settings, credentials, OCP store, adverts and notifications: one
' copy a name, as a server keeps one copy of a database) and read back; what nothing wrote reads as empty.
Imports System.Collections.Concurrent
Imports System.Data.SqlClient
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.StationExports
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class StationAttribute
        Public Property StationId As Integer
        Public Property ItemType As MyriadCore6.MediaItemTypes
        Public Property AttributeNumber As Integer
        Public Property AttributeValue As String = ""

        Public Overrides Function ToString() As String
            Return $"{StationId}/{ItemType}/{AttributeType}/{AttributeNumber} {Description}"
        End Function
    End Class

    Partial Public Class StationSettings
        Public Property Scheduling As SchedulingSettingsClass

        ''' <summary>How far ahead and how a station's logs are scheduled.</summary>
        Public Class SchedulingSettingsClass
            Public Property AutoScheduleHoursAhead As Integer
            Public Property AutoScheduleHoursAheadMinsPastHour As Integer
            Public Property AutoScheduleCustomDays As String = ""
            Public Property ScheduleAdverts As Boolean
            Public Property DelayAdvertLogMerge As Boolean
        End Class
    End Class

    Partial Public Class MyriadDatabase

        ''' <summary>What this stand-in keeps for one database name.</summary>
        Friend Class StationStore
            Public ReadOnly Stations As New ConcurrentDictionary(Of Integer, StationInfo)
            Public ReadOnly Attributes As New List(Of StationAttribute)
            Public AttributesLastModifiedUtc As Date
            Public ReadOnly Settings As New ConcurrentDictionary(Of Integer, StationSettings)
            Public ReadOnly Exports As New ConcurrentDictionary(Of Integer, IStationExportSettings)
            Public ReadOnly Connections As New ConcurrentDictionary(Of Integer, List(Of SettingsBase))
            Public NextExportReference As Integer
            Public ReadOnly DatabaseSettings As New DatabaseSettingsClass
            Public ReadOnly Credentials As New Credentials.CredentialsStorage
            Public ReadOnly Ocp As New OCP.OcpStorage
            Public ReadOnly Adverts As New AdvertsStorage
            Public ReadOnly Notifications As New Notifications.NotificationManager
        End Class

        Private Shared ReadOnly _StationStores As New ConcurrentDictionary(Of String, StationStore)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _OwnStationData As New StationStore

        ''' <summary>The store kept under the database's name (an unnamed instance keeps its own).</summary>
        Friend ReadOnly Property StationData As StationStore
            Get
                Return NamedStore(_StationStores, _OwnStationData, Function() New StationStore)
            End Get
        End Property

        Private Shared Function SameAttribute(a As StationAttribute, b As StationAttribute) As Boolean
            Return a.StationId = b.StationId AndAlso a.ItemType = b.ItemType AndAlso a.AttributeType = b.AttributeType AndAlso a.AttributeNumber = b.AttributeNumber
        End Function

        ''' <summary>The station's attributes written so far, of an item type and attribute type (-1: any).</summary>
        Public Function ReadStoredStationAttributes(stationId As Integer, itemType As Integer, attributeType As Integer) As List(Of StationAttribute)
            With StationData
                SyncLock .Attributes
                    Return .Attributes.Where(Function(a) (stationId < 0 OrElse a.StationId = stationId) AndAlso
                                                         (itemType < 0 OrElse CInt(a.ItemType) = itemType) AndAlso
                                                         (attributeType < 0 OrElse CInt(a.AttributeType) = attributeType)).ToList()
                End SyncLock
            End With
        End Function

        ''' <summary>Writes (or replaces) one attribute of a station.</summary>
        Public Function WriteStationAttributeByCn(cn As SqlConnection, attribute As StationAttribute, Optional silentMode As Boolean = True) As Boolean
            If attribute Is Nothing Then Return False
            With StationData
                SyncLock .Attributes
                    .Attributes.RemoveAll(Function(a) SameAttribute(a, attribute))
                    .Attributes.Add(attribute)
                End SyncLock
            End With
            Return True
        End Function

        Public Function DeleteStationAttributeByCnAsync(cn As SqlConnection, attribute As StationAttribute, silentMode As Boolean) As Task(Of Boolean)
            If attribute Is Nothing Then Return Task.FromResult(False)
            With StationData
                SyncLock .Attributes
                    .Attributes.RemoveAll(Function(a) SameAttribute(a, attribute))
                End SyncLock
            End With
            Return Task.FromResult(True)
        End Function

        Public Function ReadItemCountUsingStationAttribute(stationId As Integer, itemType As MyriadCore6.MediaItemTypes, attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeNumber As Integer) As Integer
            Return ReadItemCountUsingStationAttribute(stationId, itemType, attributeType, attributeNumber, True)
        End Function

        ''' <summary>The child attribute numbers used under a parent attribute: items carry none here.</summary>
        Public Function ReadActiveChildAttributesForParentAttributeAsync(params As ReadActiveChildAttributesParams) As Task(Of ObjectResult(Of List(Of Integer)))
            Return Task.FromResult(New ObjectResult(Of List(Of Integer))(New List(Of Integer)))
        End Function

        ''' <summary>The attribute types a station can have (the enum's named kinds).</summary>
        Public Function ReadAttributeTypesAsync() As Task(Of List(Of AttributeTypeInfo))
            Dim types = [Enum].GetValues(GetType(AttributeTypeInfo.AttributesTypeEnum)).Cast(Of AttributeTypeInfo.AttributesTypeEnum).Distinct().
                              Select(Function(t) New AttributeTypeInfo With {.AttributeType = t}).ToList()
            Return Task.FromResult(types)
        End Function

        ''' <summary>The station list, of a type and enabled or not when asked.</summary>
        Public Function ReadStationInfos(params As MyriadDatabaseBase.ReadStationsParams) As ObjectResult(Of List(Of StationInfo))
            Dim stations = ReadStationInfosAsync().Result
            If params?.StationType IsNot Nothing Then stations = stations.Where(Function(s) s.StationType = params.StationType.Value).ToList()
            Return New ObjectResult(Of List(Of StationInfo))(stations)
        End Function

        ''' <summary>The stations of a split group that take multi-station voice tracks: none is set up here.</summary>
        Public Function ReadMultiStationVtEnabledSplitStationsAsync(externalReference As String) As Task(Of ObjectResult(Of List(Of StationInfo)))
            Return Task.FromResult(New ObjectResult(Of List(Of StationInfo))(New List(Of StationInfo)))
        End Function

        ''' <summary>Writes the station's settings (those its log reads too).</summary>
        Public Function WriteStationSettingsAsync(settings As StationSettings, silentMode As Boolean) As Task(Of BooleanResult)
            If settings Is Nothing Then Return Task.FromResult(New BooleanResult(False, "No settings given"))
            StationData.Settings(settings.StationId) = settings
            Return Task.FromResult(New BooleanResult(True))
        End Function

        ''' <summary>Writes a station action to the station's history: the debug log here.</summary>
        Public Sub LogStationActionToHistory(area As SecurityLogging.AppAreaIdsEnum, eventId As Integer, stationId As Integer, text As String, Optional detail As String = "")
            Debug.WriteLine($"Station {stationId} history {area}/{eventId}: {text} {detail}")
        End Sub

#Region "Station exports"

        Public Function ReadStationExportsAsync(stationId As Integer, isEnabled As Boolean?) As Task(Of ObjectResult(Of List(Of IStationExportSettings)))
            Dim exports = StationData.Exports.Values.Where(Function(e) e.StationId = stationId AndAlso (isEnabled Is Nothing OrElse e.Enabled = isEnabled.Value)).
                                                      OrderBy(Function(e) e.Reference).ToList()
            Return Task.FromResult(New ObjectResult(Of List(Of IStationExportSettings))(exports))
        End Function

        Public Function ReadStationExportAsync(reference As Integer) As Task(Of ObjectResult(Of IStationExportSettings))
            Dim export As IStationExportSettings = Nothing
            If StationData.Exports.TryGetValue(reference, export) Then Return Task.FromResult(New ObjectResult(Of IStationExportSettings)(export))
            Return Task.FromResult(New ObjectResult(Of IStationExportSettings)(Nothing, $"Station export {reference} was not found"))
        End Function

        Public Function WriteNewStationExportAsync(settings As IStationExportSettings) As Task(Of IntegerResult)
            If settings Is Nothing Then Return Task.FromResult(New IntegerResult(0, "No export settings given"))
            settings.Reference = Threading.Interlocked.Increment(StationData.NextExportReference)
            StationData.Exports(settings.Reference) = settings
            Return Task.FromResult(New IntegerResult(settings.Reference))
        End Function

        Public Function WriteStationExportAsync(settings As IStationExportSettings) As Task(Of BooleanResult)
            If settings Is Nothing OrElse Not StationData.Exports.ContainsKey(settings.Reference) Then Return Task.FromResult(New BooleanResult(False, "Station export not found"))
            StationData.Exports(settings.Reference) = settings
            Return Task.FromResult(New BooleanResult(True))
        End Function

        Public Function DeleteStationExportAsync(reference As Integer) As Task(Of BooleanResult)
            Dim removed As IStationExportSettings = Nothing
            Return Task.FromResult(New BooleanResult(StationData.Exports.TryRemove(reference, removed)))
        End Function

        ''' <summary>Whether the station's licence covers its export formats: the licence stand-in grants none.</summary>
        Public Function CheckStationExportFormatsEntitlementsAsync(stationId As Integer) As Task(Of BooleanResult)
            Return Task.FromResult(New BooleanResult(False, "The station's licence does not cover station exports"))
        End Function

#End Region

#Region "Station connections"

        Public Function ReadStationConnectionsAsync(stationId As Integer) As Task(Of ObjectResult(Of List(Of SettingsBase)))
            Dim connections As List(Of SettingsBase) = Nothing
            If Not StationData.Connections.TryGetValue(stationId, connections) Then connections = New List(Of SettingsBase)
            SyncLock connections
                Return Task.FromResult(New ObjectResult(Of List(Of SettingsBase))(connections.ToList()))
            End SyncLock
        End Function

        Public Function WriteStationConnectionAsync(stationId As Integer, connection As SettingsBase) As Task(Of BooleanResult)
            If connection Is Nothing Then Return Task.FromResult(New BooleanResult(False, "No connection given"))
            Dim connections = StationData.Connections.GetOrAdd(stationId, Function(s) New List(Of SettingsBase))
            SyncLock connections
                connections.RemoveAll(Function(c) c.ConnectionType = connection.ConnectionType AndAlso c.ConnectionNumber = connection.ConnectionNumber)
                connections.Add(connection)
            End SyncLock
            Return Task.FromResult(New BooleanResult(True))
        End Function

        ''' <summary>The database's connection of a type and number, as the settings class the caller names; not found when none was written.</summary>
        Public Function ReadDatabaseConnectionAsync(Of T As SettingsBase)(connectionType As ConnectionTypeEnum, connectionNumber As Integer) As Task(Of ObjectResult(Of T))
            Dim found = StationData.Connections.Values.SelectMany(Function(l) l).OfType(Of T).FirstOrDefault(Function(c) c.ConnectionType = connectionType AndAlso c.ConnectionNumber = connectionNumber)
            If found Is Nothing Then Return Task.FromResult(New ObjectResult(Of T)(Nothing, $"Connection {connectionType} {connectionNumber} was not found"))
            Return Task.FromResult(New ObjectResult(Of T)(found))
        End Function

#End Region

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.StationExports

    Partial Public Interface IStationExportSettings
        Property Reference As Integer
        Property StationId As Integer
        ReadOnly Property Description As String
        ReadOnly Property Summary As String
        ReadOnly Property SupportedFeatures As List(Of String)
    End Interface

    Partial Public Class StationExportSettingsBase
        Public Property Reference As Integer Implements IStationExportSettings.Reference
        Public Property StationId As Integer Implements IStationExportSettings.StationId

        ''' <summary>The export's kind in words.</summary>
        Public ReadOnly Property Description As String Implements IStationExportSettings.Description
            Get
                Return ExportType.ToString()
            End Get
        End Property

        Public Overridable ReadOnly Property Summary As String Implements IStationExportSettings.Summary
            Get
                Return $"{Description} ({If(Enabled, "enabled", "disabled")})"
            End Get
        End Property

        Public ReadOnly Property SupportedFeatures As New List(Of String) Implements IStationExportSettings.SupportedFeatures
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections

    Partial Public Class SettingsBase
        ''' <summary>The station the connection belongs to.</summary>
        Public Property StationId As Integer
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class SecurityLogging
        Public Enum ActionIdsEnum
            Unknown = 0
            WriteSettings = 1
        End Enum
    End Class

    Partial Public Class MyriadDatabase

        ''' <summary>Writes an event to the station's history: the debug log here.</summary>
        Public Sub LogActionToHistory(item As Directory6.EventItem, stationId As Integer)
            Debug.WriteLine($"Station {stationId} history {item?.EventId}/{item?.EventLevel}: {item?.Description} ({item?.Status})")
        End Sub

    End Class

    Partial Public Class MyriadDatabaseBase
        Partial Public Class MediaSettings
            ''' <summary>Whether each station has attributes of its own (else station 0's are shared).</summary>
            Public Property EnablePerStationAttributes As Boolean
        End Class
    End Class

    Partial Public Class StationInfo
        Public Property StationReference As String = ""

        ''' <summary>A station's reference made from its id, as new stations are given.</summary>
        Public Shared Function GetStationReference(stationId As Integer) As String
            Return $"StationId{stationId}"
        End Function
    End Class

    Public Module OcpPasswordExtensions
        ''' <summary>The password as it is stored; no cipher runs here (OcpShared.DecryptPassword reads it back unchanged).</summary>
        <Runtime.CompilerServices.Extension>
        Public Function EncryptPassword(text As String) As String
            Return text
        End Function
    End Module

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Connections

    Public Enum MyriadApplicationTypeEnum
        Unknown = 0
        MyriadPlayout = 1
        RES = 2
    End Enum

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.OCP.SocialMedia

    Partial Public Class FacebookPageDescriptor
        Public Property IsTokenEncrypted As Boolean
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.SocialMedia

    ''' <summary>A Facebook page a user's token manages.</summary>
    Public Class FacebookPageInfo
        Public Property PageId As Decimal
        Public Property PageName As String = ""
        Public Property AccessToken As String = ""
    End Class

    ''' <summary>Facebook sign-in for an app: Facebook is not reached here, so a token manages no pages.</summary>
    Public Class FacebookAuth
        Public ReadOnly Property AppId As String
        Public Sub New(appId As String, appSecret As String)
            Me.AppId = appId
        End Sub
        Public Function AcquirePages(token As String) As List(Of FacebookPageInfo)
            Return New List(Of FacebookPageInfo)
        End Function
        ''' <summary>Whether the token manages the page: Facebook cannot confirm it here, so no.</summary>
        Public Function CheckToken(token As String, pageId As String) As Boolean
            Return False
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadDatabase

        Public Function ReadStationAttributesAsync(stationId As Integer, itemType As Integer, attributeType As Integer) As Task(Of List(Of StationAttribute))
            Return ReadStationAttributesAsync(stationId, itemType, attributeType, True)
        End Function

        ''' <summary>The stations with any feature enabled (of any type): the licence stand-in enables none.</summary>
        Public Function ReadAnyFeaturesEnabledStationsAsync() As Task(Of ObjectResult(Of List(Of StationInfo)))
            Return ReadAnyFeaturesEnabledStationsAsync(Nothing, GaldeLio.MyriadDatabaseCore6.Stations.EnablerCodeFeaturesFlags.None)
        End Function

    End Class

    Partial Public Class DbCoreShared

        Public Shared Function WriteStationSettingsAsync(database As MyriadDatabase, settings As StationSettings, silentMode As Boolean) As Task(Of BooleanResult)
            If database Is Nothing Then Return Task.FromResult(New BooleanResult(False, "No database"))
            Return database.WriteStationSettingsAsync(settings, silentMode)
        End Function

        ''' <summary>Writes each of the station's connections.</summary>
        Public Shared Async Function WriteStationConnectionsAsync(database As MyriadDatabase, stationId As Integer, connections As List(Of SettingsBase)) As Task(Of BooleanResult)
            If database Is Nothing Then Return New BooleanResult(False, "No database")
            For Each connection In If(connections, New List(Of SettingsBase))
                Dim written = Await database.WriteStationConnectionAsync(stationId, connection)
                If Not written.Success Then Return written
            Next
            Return New BooleanResult(True)
        End Function

    End Class

    Partial Public Class SharedSettings
        Partial Public Class FileLocationsClass
            Public Function GetLogPath() As String
                Return GetLogPath(LogPathTypeEnum.General)
            End Function
        End Class
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections

    Partial Public Class RemoteDatabaseSettings
        Public Property Username As String = ""
        Public Property Password As String = ""
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Credentials

    Partial Public Class CredentialsStorage
        ''' <summary>The credential with its secrets; Nothing when none has the reference.</summary>
        Public Function ReadCredentialAsync(reference As Integer) As Task(Of ObjectResult(Of Credential))
            Dim found As Credential = Nothing
            If _Items.TryGetValue(reference, found) Then Return Task.FromResult(New ObjectResult(Of Credential)(found))
            Return Task.FromResult(New ObjectResult(Of Credential)(Nothing, $"Credential {reference} was not found"))
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>Where a station's log files are written and how they are named.</summary>
    Public Class LogFilesLocation
        Public Enum LocationTypeEnum
            [Default] = 0
            FromStationExportSettings = 1
        End Enum

        Public Property LocationType As LocationTypeEnum
        Public Property FirstFilePath As String = ""
        Public Property Prefix As String = ""
        ''' <summary>The date part of a file's name (a .NET date format); the hour's date when blank.</summary>
        Public Property FilenameFormat As String = ""
        ''' <summary>Credentials of where the files are delivered (FTP, Dropbox).</summary>
        Public Property FtpUsername As String = ""
        Public Property FtpPassword As String = ""
        Public Property DropboxToken As String = ""
        Public Property DropboxRefreshToken As String = ""

        ''' <summary>The file each day from the date is written to (the first day only, unless all are asked for).</summary>
        Public Function GetLogFilenames(startDateUtc As Date, allDays As Boolean) As List(Of String)
            If String.IsNullOrWhiteSpace(FirstFilePath) Then Return New List(Of String)
            Dim format = If(String.IsNullOrWhiteSpace(FilenameFormat), "yyyyMMdd", FilenameFormat)
            Return New List(Of String) From {IO.Path.Combine(FirstFilePath, $"{Prefix}{startDateUtc.ToString(format, Globalization.CultureInfo.InvariantCulture)}.txt")}
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.StationExports

    Partial Public Interface IStationExportSettings
        Property LogFilesLocation As LogFilesLocation
    End Interface

    Partial Public Class StationExportSettingsBase
        Public Property LogFilesLocation As New LogFilesLocation Implements IStationExportSettings.LogFilesLocation
    End Class

    ''' <summary>The log dates and the stations' exports to send them to.</summary>
    Public Class SendToStationExportsParams
        Public Property StartDateUtc As Date
        Public Property EndDateUtc As Date
        Public Property Stations As New List(Of Scheduling.ScheduleLogParams.StationExportsDisplayTask)
    End Class

    ''' <summary>
    ''' Sends a station's logs to its exports. The export formats of the other systems are not here:
    ''' each export's file for the first day is written, holding no items.
    ''' </summary>
    Public Class StationExporter
        Public ReadOnly Property Database As MyriadDatabase
        Public ReadOnly Property Station As StationInfo

        Public Sub New(database As MyriadDatabase, station As StationInfo)
            Me.Database = database
            Me.Station = station
        End Sub

        Public Function SendToStationExportsAsync(params As SendToStationExportsParams, ct As Threading.CancellationToken) As Task(Of BooleanResult)
            Try
                For Each task In If(params?.Stations, New List(Of Scheduling.ScheduleLogParams.StationExportsDisplayTask))
                    For Each file In task.Settings.LogFilesLocation.GetLogFilenames(params.StartDateUtc, False)
                        IO.File.WriteAllText(file, "")
                    Next
                Next
                Return Threading.Tasks.Task.FromResult(New BooleanResult(True))
            Catch ex As Exception
                Return Threading.Tasks.Task.FromResult(New BooleanResult(ex))
            End Try
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Scheduling

    Partial Public Class ScheduleLogParams
        ''' <summary>One export of a station that a log is sent to.</summary>
        Public Class StationExportsDisplayTask
            Public Property Settings As StationExports.IStationExportSettings
            Public Property IsSelected As Boolean
            Public Sub New(settings As StationExports.IStationExportSettings, isSelected As Boolean)
                Me.Settings = settings
                Me.IsSelected = isSelected
            End Sub
        End Class
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadLog

        ''' <summary>An AI voice link placed in a log, or why not.</summary>
        Public Class AiVoiceLinkResult
            Inherits BooleanResult
            Public Sub New(result As Boolean, Optional errorMessage As String = "")
                MyBase.New(result, errorMessage)
            End Sub
        End Class

        ''' <summary>Places an AI voice link among the log's items: no AI voice engine is here, so none is placed.</summary>
        Public Function AutoPlaceAiVoiceLink(logItem As LogItem, item As AiVoiceLinkItem, relatedItems As List(Of LogItem)) As AiVoiceLinkResult
            Return New AiVoiceLinkResult(False, "No AI voice link engine is available to place the link")
        End Function

    End Class

End Namespace
