' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library, which no registry serves: the
' station, station-settings, log and database members that part 001 (the playout engine daemon)
' uses when it opens a database and its stations. No SQL Server is reached here: what callers
' write is kept in memory and read back, and what nothing wrote reads as empty.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class StationInfo
        Public Property StationType As StationTypeEnum = StationTypeEnum.MyriadPlayout
        Public Property FamilyStationId As Integer
        Public Property FamilySettingsStationId As Integer
        Public Property IsTrainingStation As Boolean
    End Class

    Partial Public Class StationSettings

        ''' <summary>How a station shares its log with split stations.</summary>
        Public Class SplitSettingsClass
            Public Enum SplitTypeEnum
                None = 0
                SplitLogMaster = 1
                SplitLogClientLate = 2
                SplitLogClientEarly = 3
            End Enum
            Public Property SplitType As SplitTypeEnum
            Public Property ExternalReference As String = ""
            Public Property MasterComputerAddress As String = ""
            Public Property ConnectToSplitMaster As Boolean
        End Class

        ''' <summary>The station's automation (QAE) settings.</summary>
        Public Class QaeSettings
            Public Property AutoRestartIsEnabled As Boolean
            Public Property AutoRestartDelayDuration As TimeSpan
        End Class

        Public Property SettingsStationId As Integer
        Public Property Split As New SplitSettingsClass
        Public Property Qae As New QaeSettings
        Public Property Connections As New List(Of SettingsBase)

        ''' <summary>Cloud stations may not use some local settings; nothing is set here that needs changing.</summary>
        Public Sub EnforceCloudSettingRequirements(silentMode As Boolean)
        End Sub

    End Class

    ''' <summary>A station's played-out log: its settings and automation state.</summary>
    Partial Public Class MyriadLog
        ''' <summary>The station's settings, as its database keeps them.</summary>
        Public ReadOnly Property StationSettings As StationSettings
            Get
                Return MyriadDatabase?.GetStationSettings(StationId, True)
            End Get
        End Property
        Public Property QaeState As Object

        ''' <summary>Tells the log's watchers of a change made elsewhere (a message from another program).</summary>
        Public Sub TriggerItemChangedEvent(e As ILog.LogItemChangedEventArgs)
            RaiseEvent ItemChangedEvent(Me, e)
        End Sub
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections

    ''' <summary>One outside connection of a station (encoder, OCP ...).</summary>
    Public Class SettingsBase
        Public Property ConnectionType As ConnectionTypeEnum
        Public Property Enabled As Boolean = True
        Public Property Description As String = ""
        Public Property ComputerAddress As String = ""
        Public Property ConnectionNumber As Integer

        Public Overridable ReadOnly Property EffectiveEnabled As Boolean
            Get
                Return Enabled
            End Get
        End Property

        ''' <summary>The computer the connection goes to ("" when none is set).</summary>
        Public Overridable ReadOnly Property EffectiveComputerAddress As String
            Get
                Return If(ComputerAddress, "").Trim
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return If(Description > "", Description, ConnectionType.ToString)
        End Function
    End Class

    ''' <summary>A station's connection to an OCP (now-playing outputs) service.</summary>
    Public Class OcpSettings
        Inherits SettingsBase
        Public Property ServiceAddress As String = ""
        Public Property StationId As Integer
        Public Property StationReference As String = ""
        Public Property ShowOCPWarnings As Boolean
        Public Sub New()
            ConnectionType = ConnectionTypeEnum.OCP
        End Sub
    End Class

End Namespace
