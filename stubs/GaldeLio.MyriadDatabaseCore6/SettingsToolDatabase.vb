' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (Myriad database client, not served
' by any registry): what part 006 (the settings program) reads and writes: database settings and
' their remote (replication) part, connection records, station records, station enabler codes,
' example replication tasks and the station portal lookups of its first-run setup. No SQL Server or
' portal is reachable here: what callers write is kept in memory for the database's name and read
' back; what nothing wrote reads as empty. A station enabler code is never found.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections

Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>Database-wide settings.</summary>
    Partial Public Class DatabaseSettings

        ''' <summary>Replication to a remote (cloud) system.</summary>
        Partial Public Class RemoteSettings
            Public Property ConnectToRemotePlayout As Boolean
            Public Property StoreReplicationInformation As Boolean
        End Class

        Public Property Remote As New RemoteSettings

    End Class

    Partial Public Class MyriadDatabaseBase

        Partial Public Class DatabaseSettingsClass
            Inherits GaldeLio.MyriadDatabaseCore6.DatabaseSettings
        End Class

    End Class

    Partial Public Class StationInfo
        Public Property StationId As Integer
        Public Property BRApiKey As String = ""
    End Class

    Partial Public Class SharedSettings

        Public Shared ReadOnly Property SharedHkcuRegistryKeyBase As String = "SOFTWARE\GaldeLio\Profiles\(Shared)"

    End Class

    Partial Public Class MyriadDatabase

        ''' <summary>The station records written so far, by id.</summary>
        Public Function ReadStationInfosAsync() As Task(Of List(Of StationInfo))
            Return Task.FromResult(StationData.Stations.Values.OrderBy(Function(s) s.StationId).ToList())
        End Function

        ''' <summary>The station with this id; Nothing when none was written.</summary>
        Public Function ReadStationInfoAsync(stationId As Integer, silentMode As Boolean) As Task(Of StationInfo)
            Return Task.FromResult(GetStationInfo(stationId))
        End Function

        ''' <summary>Writes the station record; answers whether it was written.</summary>
        Public Function WriteStationInfo(station As StationInfo) As BooleanResult
            If station Is Nothing Then Return New BooleanResult(False, "No station given")
            StationData.Stations(station.StationId) = station
            Return New BooleanResult(True)
        End Function

        ''' <summary>The station's enabler code: none is ever found here.</summary>
        Public Function ReadStationEnablerCodeAsync(stationId As Integer, useCache As Boolean, checkOnline As Boolean, silentMode As Boolean) As Task(Of Stations.StationEnablerCodeInfo)
            Return Task.FromResult(Of Stations.StationEnablerCodeInfo)(Nothing)
        End Function

        ''' <summary>The connection records of this kind written so far (as ReadDatabaseConnectionAsync reads them).</summary>
        Public Function ReadDatabaseConnectionsAsync(Of T)(connectionType As ConnectionTypeEnum, silentMode As Boolean) As Task(Of ObjectResult(Of List(Of T)))
            Dim connections = StationData.Connections.Values.SelectMany(Function(l) l.ToList()).Where(Function(c) c.ConnectionType = connectionType).OfType(Of T)()
            Return Task.FromResult(New ObjectResult(Of List(Of T))(connections.ToList()))
        End Function

    End Class

    Partial Public Class DbCoreShared

        ''' <summary>Writes the settings handed in as the database's settings (with none, those it holds stand).</summary>
        Public Shared Function WriteDatabaseSettingsAsync(database As MyriadDatabase, settings As DatabaseSettings) As Task(Of BooleanResult)
            If database Is Nothing Then Return Task.FromResult(New BooleanResult(False, "No database"))
            If settings IsNot Nothing AndAlso settings IsNot database.DatabaseSettings Then
                For Each setting In GetType(DatabaseSettings).GetProperties().Where(Function(p) p.CanWrite AndAlso p.GetIndexParameters().Length = 0)
                    setting.SetValue(database.DatabaseSettings, setting.GetValue(settings))
                Next
            End If
            Return Task.FromResult(New BooleanResult(True))
        End Function

    End Class

    ''' <summary>The station portal's web service (station details by API key). It cannot be reached here:
    ''' each lookup succeeds with no details.</summary>
    Partial Public Class BroadcastDotRadio

        Public Class BRStationInformation
            Public Property StationName As String = ""
        End Class

        Public Class BRMyriadAnywhereInformation
            Public Property AnywhereCloudSiteName As String = ""
        End Class

        Public Shared Function ReadStationInformationAsync(apiKey As String) As Task(Of ObjectResult(Of BRStationInformation))
            Return Task.FromResult(New ObjectResult(Of BRStationInformation)())
        End Function

        Public Shared Function ReadStationAnywhereInformationAsync(apiKey As String) As Task(Of ObjectResult(Of BRMyriadAnywhereInformation))
            Return Task.FromResult(New ObjectResult(Of BRMyriadAnywhereInformation)())
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.MyriadTasks

    Partial Public Class MyriadTaskStorage

        Public Const ExampleReplicationTaskType As String = "CLReplicateMyriadTask"

        ''' <summary>Writes an example replication task (disabled) into this store.</summary>
        Public Async Function CreateExampleReplicationTasksAsync(silentMode As Boolean) As Task(Of BooleanResult)
            Dim written = Await WriteMyriadTaskAsync(New MyriadTaskInfo With {.Title = "Replicate", .TaskType = ExampleReplicationTaskType, .IsEnabled = False})
            Return New BooleanResult(written IsNot Nothing AndAlso Not written.Failed)
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Stations

    ''' <summary>A station's enabler code and what it enables.</summary>
    Partial Public Class StationEnablerCodeInfo
        Public Property StationId As Integer
        Public Property EnablerCode As String = ""
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections

    Public Enum ConnectionTypeEnum
        Unknown = 0
        CloudHost = 1
        BREncoder1Service = 2
        OCP = 3
        Ivc = 4
        EncoderApi = 5
        OcpApi = 6
        RemoteDatabase = 7
        DatabaseRemote
    End Enum

    ''' <summary>Where a remote (replication) system is.</summary>
    Public Class RemoteDatabaseSettings
        Inherits SettingsBase
        Public Property ComputerPort As Integer
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class SharedSettings

        ''' <summary>Saves the profile's shared settings: they are kept in memory by this object here.</summary>
        Public Function SaveProfile() As Boolean
            Return Not String.IsNullOrWhiteSpace(ProfileName)
        End Function

    End Class

End Namespace
