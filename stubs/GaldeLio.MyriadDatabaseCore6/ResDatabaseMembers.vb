' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' database members the remote edit server (part 005) calls. There is no SQL Server here: stations,
' settings and logs are kept in memory for the database's name as they are written or first asked
' for (settings read as copies); what nothing wrote reads empty. Log items' title and artist ids are resolved on the media
' library's title and artist tables. Enabler (licence) questions always answer "not enabled".
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.Stations

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadDatabase

        ''' <summary>True when the database is held in Azure (never here).</summary>
        Public ReadOnly Property IsDatabaseInAzure As Boolean

        ''' <summary>The stations written so far, by id.</summary>
        Public ReadOnly Property Stations As Dictionary(Of Integer, StationInfo)
            Get
                Return New Dictionary(Of Integer, StationInfo)(StationData.Stations)
            End Get
        End Property

        Public Function GetStationInfo(stationId As Integer) As StationInfo
            Dim station As StationInfo = Nothing
            StationData.Stations.TryGetValue(stationId, station)
            Return station
        End Function

        Public Function GetStationInfoViewModel(stationId As Integer) As StationInfo
            Return GetStationInfo(stationId)
        End Function

        ''' <summary>The station whose attributes a station uses: its own.</summary>
        Public Function GetStationAttributesId(stationId As Integer) As Integer
            Return stationId
        End Function

        ''' <summary>A copy of a station's settings as written, or kept from the first time they are asked for, as a database read gives each caller its own.</summary>
        Public Function GetStationSettings(stationId As Integer, silentMode As Boolean) As StationSettings
            Dim settings = CloneObject.CloneEx(StationData.Settings.GetOrAdd(stationId, Function(id) New StationSettings With {.StationId = id}))
            settings.Store = StationData.Settings
            Return settings
        End Function

        ''' <summary>A station's playout log: the one log the database keeps for the station (its shared log).</summary>
        Public Function GetPlayoutLog(stationId As Integer, Optional silentMode As Boolean = True) As MyriadLog
            Return GetSharedPlayoutLog(stationId, silentMode)
        End Function

        ''' <summary>The station's enabler code (none is ever found here).</summary>
        Public Function ReadStationEnablerCodeAsync(stationId As Integer) As Task(Of StationEnablerCodeInfo)
            Return ReadStationEnablerCodeAsync(stationId, True, False, True)
        End Function

        ''' <summary>Stations with these features enabled: none, as no enabler code is found here.</summary>
        Public Function ReadAllFeaturesEnabledStationsAsync(stationType As StationInfo.StationTypeEnum, features As EnablerCodeFeaturesFlags) As Task(Of List(Of StationInfo))
            Return Task.FromResult(New List(Of StationInfo))
        End Function

        ''' <summary>Whether a station has a feature enabled: never, as no enabler code is found here.</summary>
        Public Function IsStationFeatureEnabledAsync(stationId As Integer, feature As EnablerCodeFeaturesFlags) As Task(Of Boolean)
            Return Task.FromResult(False)
        End Function

        ''' <summary>Gives each item its title's id and its artists' ids from the media library's title and artist tables (added there when missing).</summary>
        Public Async Function ResolveLogItemsTitleAndArtistIdsAsync(items As IEnumerable(Of LogItem)) As Task
            For Each item In items
                item.ItemTitleId = Await Media.ReadOrInsertItemTitleAsync(item.ItemTitle, True)
                For Each artist In item.Artists
                    artist.ArtistId = (Await Media.ReadOrInsertArtistNameAsync(artist.ArtistName)).Result
                Next
            Next
        End Function

        ''' <summary>Every cloud station exists here (there is no cloud to compare with).</summary>
        Public Function VerifyAllCloudStationsExistAsync(progress As Object, silentMode As Boolean) As Task(Of BooleanResult)
            Return Task.FromResult(BooleanResult.TrueResult)
        End Function

        Public Sub WriteStationAttributesLastModifiedDate(dateUtc As Date)
            StationData.AttributesLastModifiedUtc = dateUtc
        End Sub

        ''' <summary>No statistics service can be reached here: nothing is sent.</summary>
        Public Function SendDatabaseStatisticsAsync(properties As Dictionary(Of String, String), silentMode As Boolean) As Task
            Return Task.CompletedTask
        End Function

    End Class

    Partial Public Class StationSettings
        ''' <summary>The store of the database these settings were read from (Nothing when not read), whose stored settings the dates below are set in too.</summary>
        Friend Store As Concurrent.ConcurrentDictionary(Of Integer, StationSettings)
        Public Sub SetLastScheduleReplicationDate(replicationDateUtc As Date)
            LastScheduleReplicationUtc = replicationDateUtc
            If Store IsNot Nothing Then Store(StationId).LastScheduleReplicationUtc = replicationDateUtc
        End Sub
        Public Sub SetLastScheduledLogReplicationDate(dateUtc As Date)
            LastScheduledLogReplicationUtc = dateUtc
            If Store IsNot Nothing Then Store(StationId).LastScheduledLogReplicationUtc = dateUtc
        End Sub
    End Class

End Namespace
