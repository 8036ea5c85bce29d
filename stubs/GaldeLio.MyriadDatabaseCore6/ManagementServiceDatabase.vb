' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (Myriad database client, not served
' by any registry): the shared settings of a profile and the Myriad database client, as part 008 (the
' management service) opens them at start. No SQL Server runs here: a named database opens, what
' callers write (registered locations, tasks) is kept in memory under the database's name and read
' back, and what nothing wrote reads as empty.
Imports System.IO
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class SharedSettings

        Public Enum LoadSettingsResultEnum
            Success
            NewProfile
            Failed
            CouldntLoadProfile
            FileNotFound
            FailedLoadingSettings
            SettingsFileDoesNotExist
            SettingsLoadedAndExists
            Loaded
            CancelBypassed
        End Enum

        <Flags>
        Public Enum LoadProfileReportingLevelFlags
            None = 0
            ReportErrors = 1
            ReportWarnings = 2
            All = ReportErrors Or ReportWarnings
            UserWarning = 4
        End Enum

        Public Property ProfileName As String = ""
        Public Property LocationId As Integer
        Public Property FileLocations As New FileLocationsClass

        ''' <summary>
        ''' Takes the profile's shared settings. This stand-in keeps them in memory (nothing on this
        ''' machine stores a profile's SQL Server settings), so the result says only whether the
        ''' profile's folder exists yet: Success, else NewProfile.
        ''' </summary>
        Public Function LoadProfile(profileName As String, Optional silentMode As Boolean = True,
                                    Optional reportingLevel As LoadProfileReportingLevelFlags = LoadProfileReportingLevelFlags.None,
                                    Optional createIfMissing As Boolean = True) As LoadSettingsResultEnum
            If String.IsNullOrWhiteSpace(profileName) Then Return LoadSettingsResultEnum.CouldntLoadProfile
            Me.ProfileName = profileName
            Dim folder = MyriadMediaEngineCore6.MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName)
            Return If(Directory.Exists(folder), LoadSettingsResultEnum.Success, LoadSettingsResultEnum.NewProfile)
        End Function

        Partial Public Class FileLocationsClass

            Public Property SqlConnectionSettings As New SqlConnectionSettings
            Public Property UseCustomDirectoryName As Boolean
            Public Property CustomDirectoryName As String = ""
            Public Property Data As String = ""

        End Class

    End Class

    ''' <summary>How a Myriad database is opened.</summary>
    Partial Public Class OpenDatabaseParams

        Public Property SilentMode As Boolean
        Public Property ReadSettings As Boolean

        Public Sub New(silentMode As Boolean, readSettings As Boolean)
            Me.SilentMode = silentMode
            Me.ReadSettings = readSettings
        End Sub

    End Class

    ''' <summary>Who registers as a location of a Myriad database: machine, kind of software, version, description and profile.</summary>
    Partial Public Class RegisterLocationParams

        Public Property MachineName As String
        Public Property SoftwareType As LocationInfo.SoftwareTypeEnum
        Public Property SoftwareVersion As String
        Public Property Description As String
        Public Property ProfileName As String

        Public Sub New(machineName As String, softwareType As LocationInfo.SoftwareTypeEnum, softwareVersion As String, description As String, profileName As String)
            Me.MachineName = machineName
            Me.SoftwareType = softwareType
            Me.SoftwareVersion = softwareVersion
            Me.Description = description
            Me.ProfileName = profileName
        End Sub

    End Class

    Partial Public Class MyriadDatabase

        Private Shared ReadOnly _Locations As New Dictionary(Of String, List(Of RegisterLocationParams))(StringComparer.OrdinalIgnoreCase)

        Public Event LogActionEvent(sender As MyriadDatabase, eventItem As EventItem)

        Public ReadOnly Property AppCallback As Object
        Public ReadOnly Property DirectoryDatabase As DirectoryDatabase
        Public ReadOnly Property DatabaseName As String = ""
        Public ReadOnly Property ConnectionString As String = ""
        Public ReadOnly Property IsOpen As Boolean
        Public Property LocationId As Integer

        Public Sub New()
        End Sub

        Public Sub New(appCallback As Object, fileLocations As SharedSettings.FileLocationsClass, directoryDatabase As DirectoryDatabase)
            _AppCallback = appCallback
            _FileLocations = fileLocations
            _DirectoryDatabase = directoryDatabase
        End Sub

        ''' <summary>Opens the named database: any name opens (empty until something is written to it); a blank name does not.</summary>
        Public Function OpenDatabaseAsync(databaseName As String, connectionString As String, params As OpenDatabaseParams) As Task(Of Boolean)
            If String.IsNullOrWhiteSpace(databaseName) Then Return Task.FromResult(False)
            _DatabaseName = databaseName
            _ConnectionString = If(connectionString, "")
            _IsOpen = True
            Return Task.FromResult(True)
        End Function

        ''' <summary>Registers a location and answers its id; the same machine, software and profile keep their id.</summary>
        Public Function RegisterLocationAsync(params As RegisterLocationParams) As Task(Of IntegerResult)
            If Not IsOpen Then Return Task.FromResult(New IntegerResult(0, "The database is not open."))
            SyncLock _Locations
                Dim locations As List(Of RegisterLocationParams) = Nothing
                If Not _Locations.TryGetValue(DatabaseName, locations) Then
                    locations = New List(Of RegisterLocationParams)
                    _Locations(DatabaseName) = locations
                End If
                Dim index = locations.FindIndex(Function(l) String.Equals(l.MachineName, params.MachineName, StringComparison.OrdinalIgnoreCase) AndAlso
                                                    l.SoftwareType = params.SoftwareType AndAlso String.Equals(l.ProfileName, params.ProfileName, StringComparison.OrdinalIgnoreCase))
                If index < 0 Then
                    locations.Add(params)
                    index = locations.Count - 1
                Else
                    locations(index) = params
                End If
                Return Task.FromResult(New IntegerResult(index + 1))
            End SyncLock
        End Function

        ''' <summary>Records an action in the database's log and passes it on to LogActionEvent's handlers.</summary>
        Public Sub LogAction(eventItem As EventItem)
            RaiseEvent LogActionEvent(Me, eventItem)
        End Sub

        Public Sub CloseDatabase()
            _IsOpen = False
        End Sub

    End Class

End Namespace
