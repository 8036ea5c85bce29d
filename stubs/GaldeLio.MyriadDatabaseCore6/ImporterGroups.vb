' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' importer groups that part 004 (the auto-importer) loads, starts, stops and checks, their
' settings, and their storage in the Myriad database. The storage keeps what callers write in
' memory, one store per database name, and reads it back. A group runs its check timer and
' records each check; importing files into the Myriad database and media store needs hosts that
' do not run here, so a check imports nothing.
Imports GaldeLio.MyriadMediaEngineCore6
Imports System.IO
Imports System.Threading
Imports GaldeLio.Common6
Imports Newtonsoft.Json

Namespace GaldeLio.MyriadDatabaseCore6.ImporterGroups

    ''' <summary>Where a group finds its files, what it makes of them and how often it looks. Plain data.</summary>
    Partial Public Class GroupSettings

        Public Enum SourceTypeEnum
            File
        End Enum

        Public Enum SourceFileSelectionTypeEnum
            AllFiles
            SpecificFile
        End Enum

        Public Enum PostImportActionEnum
            DoNothing
            Move
            Delete
        End Enum

        Public Enum DestinationMediaRangeTypeEnum
            DefaultFitting
            ByType
            SpecificId
            SpecificIds
        End Enum

        Public Property SourceType As SourceTypeEnum
        Public Property SourceFileSelectionType As SourceFileSelectionTypeEnum
        Public Property FileSourcePath As String = ""
        Public Property SourceFilenameExtensions As String = ""
        Public Property SpecificSourceFilename As String = ""
        Public Property PostImportAction As PostImportActionEnum
        Public Property MoveFileOnFailure As Boolean
        Public Property DestinationMediaRangeType As DestinationMediaRangeTypeEnum
        Public Property DestinationMediaItemType As DestinationTypeEnum
        Public Overridable Property CheckInterval As TimeSpan = TimeSpan.FromMinutes(1)
        Public Property UseOverrideItemTitle As Boolean
        Public Property OverrideItemTitle As String = ""
        Public Property UseOverrideItemDescription As Boolean
        Public Property OverrideItemDescription As String = ""
        Public Property ResetTransportFileItemType As Boolean

        ''' <summary>Where the files come from, e.g. "C:\Import\Songs (wav,mp3)" or "C:\Import\news.mp3".</summary>
        <JsonIgnore>
        Public ReadOnly Property SourceLocationDescription As String
            Get
                If SourceFileSelectionType = SourceFileSelectionTypeEnum.SpecificFile Then Return FileSourcePath.TrimEnd("\"c) & "\" & SpecificSourceFilename
                Return If(SourceFilenameExtensions > "", $"{FileSourcePath} ({SourceFilenameExtensions})", FileSourcePath)
            End Get
        End Property

        ''' <summary>How often the group looks, e.g. "every 00:01:00".</summary>
        <JsonIgnore>
        Public ReadOnly Property CheckTimeDescription As String
            Get
                Return $"every {CheckInterval:hh\:mm\:ss}"
            End Get
        End Property

    End Class

    Partial Public Class ImporterGroup
        Implements IDisposable

        Public Enum StatusEnum
            Unknown
            Stopped
            Waiting
            Checking
        End Enum

        Private ReadOnly _Lock As New Object
        Private _Timer As Timer
        Private _NextCheckUtc As Date

        Public Event LogItemAdded(sender As ImporterGroup, logItem As AppLogItemStruct)

        Public ReadOnly Property Database As MyriadDatabase
        Public Property Reference As Integer
        ''' <summary>The location the group belongs to; 0 for every location.</summary>
        Public Property LocationId As Integer
        Public Property GroupName As String = ""
        Public Property Guid As Guid
        Public Property IsEnabled As Boolean
        Public Property Settings As New GroupSettings
        Public Property Status As StatusEnum = StatusEnum.Unknown
        Public Property Progress As Integer
        Public Property CheckingInProgress As Boolean
        Public Property LastCheckedDateUtc As Date
        Public Property LastSuccessfulImportDateUtc As Date
        Public Property LastSuccessfulImportMediaId As Integer
        ''' <summary>The folder the group's log goes to, set when the group is initialised.</summary>
        Public ReadOnly Property LogPath As String = ""
        Public ReadOnly Property Logging As New AppLog
        ''' <summary>Runs a check at once (the group must have been initialised).</summary>
        Public ReadOnly Property CheckNowCommand As Prism.Commands.DelegateCommand

        Public Sub New(database As MyriadDatabase)
            _Database = database
            CheckNowCommand = New Prism.Commands.DelegateCommand(AddressOf CheckFiles)
            AddHandler Logging.ItemAdded, Sub(sender, item) RaiseEvent LogItemAdded(Me, item)
        End Sub

        Public ReadOnly Property HasLastSuccessfulImportDate As Boolean
            Get
                Return LastSuccessfulImportDateUtc > Date.MinValue
            End Get
        End Property

        ''' <summary>Time left until the next check, as m:ss; "" when the group is not waiting.</summary>
        Public ReadOnly Property TimeToNextCheck As String
            Get
                If Status <> StatusEnum.Waiting Then Return ""
                Dim left = _NextCheckUtc - Date.UtcNow
                If left < TimeSpan.Zero Then left = TimeSpan.Zero
                Return $"{CInt(Math.Floor(left.TotalMinutes))}:{left.Seconds:00}"
            End Get
        End Property

        ''' <summary>The group's own log folder under the base path: AutoImporter\Group{Reference}.</summary>
        Public Function GetLogPath(basePath As String) As String
            Return Path.Combine(If(basePath, ""), "AutoImporter", $"Group{Reference}")
        End Function

        ''' <summary>Starts the group's check timer (every Settings.CheckInterval); True once it runs.</summary>
        Public Function InitialiseGroupAsync(logPath As String, Optional silentMode As Boolean = True) As Task(Of Boolean)
            SyncLock _Lock
                _LogPath = If(logPath, "")
                Dim interval = If(Settings Is Nothing OrElse Settings.CheckInterval <= TimeSpan.Zero, TimeSpan.FromMinutes(1), Settings.CheckInterval)
                _Timer?.Dispose()
                _NextCheckUtc = Date.UtcNow + interval
                _Timer = New Timer(Sub(state) CheckFiles(), Nothing, interval, interval)
                Status = StatusEnum.Waiting
            End SyncLock
            Logging.Add(AppLogItemStruct.SourceTypeEnum.AutoImport, GroupName, "Group started")
            Return Task.FromResult(True)
        End Function

        ''' <summary>One check of the source; no file is imported here (see the file's heading).</summary>
        Private Sub CheckFiles()
            SyncLock _Lock
                If _Timer Is Nothing OrElse CheckingInProgress Then Exit Sub
                CheckingInProgress = True
                Status = StatusEnum.Checking
            End SyncLock
            Try
                LastCheckedDateUtc = Date.UtcNow
                Logging.Add(AppLogItemStruct.SourceTypeEnum.AutoImport, GroupName, $"Checked {Settings?.SourceLocationDescription}")
            Finally
                SyncLock _Lock
                    CheckingInProgress = False
                    If _Timer IsNot Nothing Then
                        Status = StatusEnum.Waiting
                        _NextCheckUtc = Date.UtcNow + If(Settings?.CheckInterval, TimeSpan.FromMinutes(1))
                    End If
                End SyncLock
            End Try
        End Sub

        ''' <summary>Stops the check timer.</summary>
        Public Sub ShutdownGroup()
            Dim wasRunning As Boolean
            SyncLock _Lock
                wasRunning = _Timer IsNot Nothing
                _Timer?.Dispose()
                _Timer = Nothing
                Status = StatusEnum.Stopped
            End SyncLock
            If wasRunning Then Logging.Add(AppLogItemStruct.SourceTypeEnum.AutoImport, GroupName, "Group stopped")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock _Lock
                _Timer?.Dispose()
                _Timer = Nothing
            End SyncLock
        End Sub

    End Class

    ''' <summary>The importer groups stored in one Myriad database, kept in memory.</summary>
    Partial Public Class ImporterGroupStorage

        ''' <summary>A stored group: its columns, with the settings as JSON.</summary>
        Private Class GroupRecord
            Public Reference As Integer
            Public LocationId As Integer
            Public GroupName As String
            Public Guid As Guid
            Public IsEnabled As Boolean
            Public SettingsJson As String
        End Class

        Private Shared ReadOnly _Stores As New Dictionary(Of String, List(Of GroupRecord))(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _Database As MyriadDatabase
        Private ReadOnly _Records As List(Of GroupRecord)

        Private Sub New(database As MyriadDatabase, records As List(Of GroupRecord))
            _Database = database
            _Records = records
        End Sub

        ''' <summary>The storage of the database's groups (shared by every client of the same database name).</summary>
        Friend Shared Function ForDatabase(database As MyriadDatabase) As ImporterGroupStorage
            Dim key = If(database?.DatabaseName, "")
            SyncLock _Stores
                Dim records As List(Of GroupRecord) = Nothing
                If Not _Stores.TryGetValue(key, records) Then
                    records = New List(Of GroupRecord)
                    _Stores(key) = records
                End If
                Return New ImporterGroupStorage(database, records)
            End SyncLock
        End Function

        ''' <summary>New group objects for the stored groups of the location (and those of every location, LocationId 0).</summary>
        Public Function ReadImporterGroupsAsync(locationId As Integer, Optional silentMode As Boolean = True) As Task(Of List(Of ImporterGroup))
            Dim result As New List(Of ImporterGroup)
            SyncLock _Records
                For Each r In _Records.Where(Function(x) x.LocationId = 0 OrElse x.LocationId = locationId)
                    result.Add(New ImporterGroup(_Database) With {
                        .Reference = r.Reference, .LocationId = r.LocationId, .GroupName = r.GroupName, .Guid = r.Guid,
                        .IsEnabled = r.IsEnabled, .Settings = JsonConvert.DeserializeObject(Of GroupSettings)(r.SettingsJson)})
                Next
            End SyncLock
            Return Task.FromResult(result)
        End Function

        ''' <summary>Stores the group (a new one gets the next reference, written back to it); replaces the stored copy of an existing one.</summary>
        Public Function WriteImporterGroupAsync(group As ImporterGroup, Optional writeParams As Object = Nothing) As Task(Of BooleanResult)
            If group Is Nothing Then Return Task.FromResult(New BooleanResult(False, "No group to write."))
            SyncLock _Records
                If group.Reference <= 0 Then group.Reference = If(_Records.Count = 0, 1, _Records.Max(Function(x) x.Reference) + 1)
                _Records.RemoveAll(Function(x) x.Reference = group.Reference)
                _Records.Add(New GroupRecord With {
                    .Reference = group.Reference, .LocationId = group.LocationId, .GroupName = group.GroupName, .Guid = group.Guid,
                    .IsEnabled = group.IsEnabled, .SettingsJson = JsonConvert.SerializeObject(If(group.Settings, New GroupSettings))})
            End SyncLock
            Return Task.FromResult(New BooleanResult(True))
        End Function

    End Class

End Namespace
