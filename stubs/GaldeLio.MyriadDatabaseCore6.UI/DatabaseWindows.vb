' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6.UI library (database and station pickers,
' database settings, remote system and scheduled task windows), which no registry serves: what part
' 006 (the settings program) shows. Each picker needs a person and a SQL Server, neither here: it
' answers as a cancelled picker does ("" or -1, False). Station enabler licensing always refuses.
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections

Namespace GaldeLio.MyriadDatabaseCore6.UI

    Partial Public Class DbCoreUIShared

        Public Shared Property DebugConfig As DebugConfig

        Public Shared Sub SetDebugMode(config As DebugConfig)
            DebugConfig = config
        End Sub

        ''' <summary>Shows the database settings window; False (cancelled) here.</summary>
        Public Shared Function DisplayDatabaseSettingsAsync(database As MyriadDatabase, owner As Window, directoryDatabase As DirectoryDatabase, readOnlyMode As Boolean, silentMode As Boolean) As Task(Of Boolean)
            Return Task.FromResult(False)
        End Function

        ''' <summary>Station enabler licensing: always refused here.</summary>
        Public Shared Function ShowStationEnablerLicensingAsync(owner As Window, database As MyriadDatabase, stationId As Integer) As Task(Of Boolean)
            Return Task.FromResult(False)
        End Function

    End Class

    Public Class SelectDatabaseParams
        Public Property SelectedDatabase As String = ""
        Public Property AllowEditing As Boolean
    End Class

    Partial Public Class SelectDatabaseWindow
        Inherits Window

        ''' <summary>The picked database's name; "" (cancelled) here.</summary>
        Public Overloads Shared Function Show(connectionString As String, databaseType As DatabaseDescription.DatabaseTypeEnum, title As String, params As SelectDatabaseParams) As String
            Return ""
        End Function

        ''' <summary>The picked database's name; "" (cancelled) here.</summary>
        Public Overloads Shared Function Show(owner As Window, connectionString As String, databaseType As DatabaseDescription.DatabaseTypeEnum, title As String, params As SelectDatabaseParams) As String
            Return ""
        End Function

    End Class

    Partial Public Class SelectStationWindow
        Inherits Window

        Public Class SelectStationParams
            Public Property SelectedStationId As Integer
        End Class

        ''' <summary>A station and its per-station settings, as a picker lists it.</summary>
        Public Class SelectedStationInfo

            Public Class StationSettings
                Public Property StationId As Integer
            End Class

            Public Property StationInfo As StationInfo
            Public Property Settings As New StationSettings

            Public ReadOnly Property Caption As String
                Get
                    If StationInfo Is Nothing Then Return ""
                    Return $"{StationInfo.StationName} ({StationInfo.StationId})"
                End Get
            End Property

        End Class

        ''' <summary>The picked station's id; -1 (none chosen) here.</summary>
        Public Overloads Shared Function Show(owner As Window, database As MyriadDatabase, stationType As StationInfo.StationTypeEnum, params As SelectStationParams) As Integer
            Return -1
        End Function

    End Class

    ''' <summary>Edits where a remote (replication) system is.</summary>
    Public Class RemoteSystemDetailsWindow
        Inherits Window

        Public ReadOnly Property Database As MyriadDatabase
        Public ReadOnly Property RemoteSettings As RemoteDatabaseSettings

        Public Sub New(database As MyriadDatabase, directoryDatabase As DirectoryDatabase, remoteSettings As RemoteDatabaseSettings, owner As Object)
            _Database = database
            _RemoteSettings = remoteSettings
        End Sub

    End Class

    ''' <summary>Lists and edits the database's scheduled Myriad tasks.</summary>
    Public Class EditScheduledMyriadTasksWindow
        Inherits Window

        Public ReadOnly Property Database As MyriadDatabase

        Public Sub New(database As MyriadDatabase, user As MyriadUser, directoryDatabase As DirectoryDatabase)
            _Database = database
        End Sub

    End Class

End Namespace
