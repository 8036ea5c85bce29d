' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (Myriad database client, not served
' by any registry): the database members that part 004 (the auto-importer) uses at start and on a
' settings reload. No SQL Server runs here: settings reloads succeed with nothing to read, no SQL
' query notification ever fires, and the licence check (which stations have a feature enabled)
' finds no station: that stand-in always refuses.
Imports System.Data.SqlClient
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>What every Myriad database client shares: its settings table and station attribute cache.</summary>
    Partial Public Class MyriadDatabaseBase

        ''' <summary>The database-wide settings, those kept under the database's name (MyriadDatabase is the only client here).</summary>
        Public ReadOnly Property DatabaseSettings As DatabaseSettingsClass
            Get
                Return DirectCast(Me, MyriadDatabase).StationData.DatabaseSettings
            End Get
        End Property

        ''' <summary>Reads the attributes of every station into the cache; there are none to read here.</summary>
        Public Function CacheAllStationAttributesAsync() As Task
            Return Task.CompletedTask
        End Function

        ''' <summary>The database-wide settings; nothing has written any here, so loading reads none and succeeds.</summary>
        Partial Public Class DatabaseSettingsClass

            Public Function LoadSettings(connection As SqlConnection) As Boolean
                Return connection IsNot Nothing
            End Function

        End Class

    End Class

    Partial Public Class MyriadDatabase
        Inherits MyriadDatabaseBase

        Private _Media As MyriadMedia
        Private _ImporterGroupStorage As ImporterGroups.ImporterGroupStorage

        ''' <summary>The media store of this database (shared by the clients of the same database name); its events tell of media actions.</summary>
        Public ReadOnly Property Media As MyriadMedia
            Get
                If _Media Is Nothing Then _Media = MyriadMedia.ForDatabase(Me)
                Return _Media
            End Get
        End Property

        ''' <summary>The importer groups of this database: one store per database name, shared by every client that opens it in this process.</summary>
        Public ReadOnly Property ImporterGroupStorage As ImporterGroups.ImporterGroupStorage
            Get
                If _ImporterGroupStorage Is Nothing Then _ImporterGroupStorage = ImporterGroups.ImporterGroupStorage.ForDatabase(Me)
                Return _ImporterGroupStorage
            End Get
        End Property

        ''' <summary>The connection string with this database as its catalogue.</summary>
        Public Function GetDatabaseConnectionString() As String
            Dim builder As New SqlConnectionStringBuilder(If(ConnectionString, ""))
            If DatabaseName > "" Then builder.InitialCatalog = DatabaseName
            Return builder.ConnectionString
        End Function

        ''' <summary>A new (not yet opened) connection to this database; the caller disposes of it.</summary>
        Public Function GetNewDbConnectionAsync(Optional openConnection As Boolean = True) As Task(Of SqlConnection)
            Return Task.FromResult(New SqlConnection(GetDatabaseConnectionString()))
        End Function

        ''' <summary>Re-reads the database's settings; there are none stored here, so it succeeds at once.</summary>
        Public Function ReloadSettingsAsync(Optional silentMode As Boolean = True) As Task(Of Boolean)
            Return Task.FromResult(IsOpen)
        End Function

        ''' <summary>Re-reads one station's settings; no station is stored here, so there is nothing to refresh.</summary>
        Public Function RefreshStationSettings(stationReference As Integer, Optional silentMode As Boolean = True) As Boolean
            Return IsOpen
        End Function

        ''' <summary>
        ''' The licence check: the stations of this database whose enabler code has the features
        ''' enabled. This stand-in always refuses: no station has any feature enabled.
        ''' </summary>
        Public Function ReadAnyFeaturesEnabledStationsAsync(stationType As StationInfo.StationTypeEnum,
                                                            features As Stations.EnablerCodeFeaturesFlags) As Task(Of ObjectResult(Of List(Of StationInfo)))
            Return Task.FromResult(New ObjectResult(Of List(Of StationInfo))(New List(Of StationInfo)))
        End Function

    End Class

    Partial Public Class MyriadMedia

        Public Event ActionEvent(sender As MyriadMedia, e As MyriadMediaActionEventArgs)

        ''' <summary>A media action (e.g. an item imported), as passed on to other programs.</summary>
        Partial Public Class MyriadMediaActionEventArgs
            Inherits EventArgs

            Public Property MediaId As Integer
            Public Property ActionDescription As String = ""
            ''' <summary>True when the action came in as a message from another program.</summary>
            Public Property IsReceivedMessage As Boolean

        End Class

    End Class

    Partial Public Class StationInfo

        Public Enum StationTypeEnum
            All
            Local
            Cloud
            Playout
            NotDefined
            MyriadPlayout
            Split
            SplitPlayer
            Splitter
        End Enum

        Public Property Reference As Integer
        Public Property StationName As String = ""

    End Class

    ''' <summary>The kinds of item an importer group makes of the files it imports.</summary>
    Public Enum DestinationTypeEnum
        Song
        Link
        Advert
        News
        Media
        Staging
    End Enum

    Partial Public Class SharedSettings

        Private _SettingsFileName As String = ""

        ''' <summary>The file the profile's settings were loaded from; "" here, where they are kept in memory.</summary>
        Public Function GetSettingsFilename() As String
            Return _SettingsFileName
        End Function

        ''' <summary>Adds the settings worth counting in usage statistics (the profile name) to the properties.</summary>
        Public Sub FillMetricsStatistics(properties As Dictionary(Of String, String))
            If properties Is Nothing Then Exit Sub
            properties("ProfileName") = If(ProfileName, "")
        End Sub

        Partial Public Class FileLocationsClass

            Public Enum LogPathTypeEnum
                General
                RemoteEditServer
            End Enum

            ''' <summary>The profile's log folder: Logs under the local application data folder of Myriad v6.</summary>
            Public Function GetLogPath(pathType As LogPathTypeEnum) As String
                Dim baseFolder = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
                Return IO.Path.Combine(baseFolder, "GaldeLio", "Myriad v6", "Logs")
            End Function

        End Class

    End Class

    ''' <summary>
    ''' A SQL Server query notification: tells when the rows a query reads change. Query
    ''' notifications need SQL Server's Service Broker, which does not run here, so it never fires.
    ''' </summary>
    Partial Public Class SqlNotification

        Public Class NotificationParameter

            Public Property Name As String
            Public Property Value As Object

            Public Sub New(name As String, value As Object)
                Me.Name = name
                Me.Value = value
            End Sub

        End Class

        Public Event NotificationTriggered(sender As SqlNotification, e As SqlNotificationEventArgs)

        Public ReadOnly Property Name As String
        Public ReadOnly Property ConnectionString As String
        Public ReadOnly Property Query As String = ""
        Public ReadOnly Property Parameters As New List(Of NotificationParameter)
        Public ReadOnly Property IsWatching As Boolean

        Public Sub New(name As String, connectionString As String, Optional silentMode As Boolean = True)
            _Name = name
            _ConnectionString = connectionString
        End Sub

        ''' <summary>Keeps the query and its parameters and starts watching when asked to.</summary>
        Public Function SetupNotification(query As String, parameters As List(Of NotificationParameter), Optional startNow As Boolean = True) As Boolean
            _Query = If(query, "")
            _Parameters.Clear()
            If parameters IsNot Nothing Then _Parameters.AddRange(parameters)
            If startNow Then _IsWatching = True
            Return True
        End Function

        Public Function StartNotificationAsync() As Task(Of Boolean)
            _IsWatching = True
            Return Task.FromResult(True)
        End Function

        Public Sub StopNotification()
            _IsWatching = False
        End Sub

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Stations

    ''' <summary>The features a station's enabler code can switch on.</summary>
    <Flags>
    Public Enum EnablerCodeFeaturesFlags
        None = 0
        AutoImporter = 1
        News = 2
        MyriadNews = News
        Playout = 4
        Schedule = 8
        ScheduleAIVoiceLink = 16
        RequiredRESFeaturesMask = 30
        Ocp = 32
        AiVoiceLinks = 64
        VoiceTracksScheduleAiVoiceLink = 128
        ScheduleAIVoiceBreaks = 256
        ScheduleAI_TTS = 512
        AiVoiceLink = AiVoiceLinks
        BasicScheduleControlFeatures = 1024
        Crossfade_Feature = 2048
        ScheduleGenerationPro = 4096
        ScheduleProAllowed = 8192
        ScheduleProFeature = 16384
    End Enum

End Namespace
