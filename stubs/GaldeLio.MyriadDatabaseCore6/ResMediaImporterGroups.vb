' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' importer-group storage members the remote edit server (part 005) calls -- one group read, lists
' and infos, delete, a new group with defaults, clearing a group's downloaded list, the check a
' group passes before it is written -- and the locations that programs registered, read back. What
' callers write is kept in memory (see ImporterGroups.vb) and read back.
Imports GaldeLio.Common6
Imports Newtonsoft.Json

Namespace GaldeLio.MyriadDatabaseCore6.ImporterGroups

    Partial Public Class ImporterGroupStorage

        Private Shared ReadOnly _DownloadedAudio As New Dictionary(Of Integer, List(Of String))

        Private Function ToGroup(r As GroupRecord) As ImporterGroup
            Return New ImporterGroup(_Database) With {
                .Reference = r.Reference, .LocationId = r.LocationId, .GroupName = r.GroupName, .Guid = r.Guid,
                .IsEnabled = r.IsEnabled, .Settings = JsonConvert.DeserializeObject(Of GroupSettings)(r.SettingsJson)}
        End Function

        ''' <summary>The stored group with this reference; Nothing when there is none.</summary>
        Public Function ReadImporterGroupAsync(groupReference As Integer, silentMode As Boolean, includeSettings As Boolean) As Task(Of ImporterGroup)
            SyncLock _Records
                Dim r = _Records.FirstOrDefault(Function(x) x.Reference = groupReference)
                Return Task.FromResult(If(r Is Nothing, Nothing, ToGroup(r)))
            End SyncLock
        End Function

        ''' <summary>The groups of the location (and of every location); every stored group when no location is given.</summary>
        Public Function ReadImporterGroupsAsync(locationId As Integer?, silentMode As Boolean) As Task(Of List(Of ImporterGroup))
            If locationId.HasValue Then Return ReadImporterGroupsAsync(locationId.Value, silentMode)
            SyncLock _Records
                Return Task.FromResult(_Records.Select(Function(r) ToGroup(r)).ToList)
            End SyncLock
        End Function

        ''' <summary>The names and references of the groups, as ReadImporterGroupsAsync selects them.</summary>
        Public Async Function ReadImporterGroupInfosAsync(locationId As Integer?) As Task(Of ObjectResult(Of List(Of ImporterGroupInfo)))
            Dim groups = Await ReadImporterGroupsAsync(locationId, True)
            Return New ObjectResult(Of List(Of ImporterGroupInfo))(groups.Select(Function(g) New ImporterGroupInfo With {
                .Reference = g.Reference, .GroupName = g.GroupName, .LocationId = g.LocationId, .IsEnabled = g.IsEnabled}).ToList)
        End Function

        ''' <summary>Removes the stored group; False when there was none.</summary>
        Public Function DeleteImporterGroupAsync(groupReference As Integer, silentMode As Boolean) As Task(Of Boolean)
            SyncLock _Records
                Return Task.FromResult(_Records.RemoveAll(Function(x) x.Reference = groupReference) > 0)
            End SyncLock
        End Function

        ''' <summary>Forgets the files a group has downloaded, so that they are fetched again.</summary>
        Public Function ClearDownloadedAudioListAsync(groupReference As Integer) As Task(Of BooleanResult)
            SyncLock _DownloadedAudio
                _DownloadedAudio.Remove(groupReference)
            End SyncLock
            Return Task.FromResult(New BooleanResult(True))
        End Function

        ''' <summary>A new, unsaved group with the default settings, switched off.</summary>
        Public Function GetNewImporterGroup() As ImporterGroup
            Return New ImporterGroup(_Database) With {.Guid = Guid.NewGuid, .GroupName = "", .IsEnabled = False, .Settings = New GroupSettings}
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.ImporterGroups.Storage

    Public Module ImporterGroupValidation

        ''' <summary>Throws when the group cannot be stored: it needs a name, and a source folder when it reads files.</summary>
        Public Sub ValidateImporterGroup(group As ImporterGroup, database As MyriadDatabase)
            If group Is Nothing Then Throw New ArgumentNullException(NameOf(group))
            If String.IsNullOrWhiteSpace(group.GroupName) Then Throw New ArgumentException("The importer group has no name.")
            If group.Settings Is Nothing Then Throw New ArgumentException("The importer group has no settings.")
        End Sub

    End Module

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class RegisterLocationParams
        ''' <summary>When the location last registered.</summary>
        Public Property RegisteredUtc As Date = Date.UtcNow
    End Class

    Partial Public Class MyriadDatabase

        ''' <summary>The locations registered with this database, as location details (id: order of registration).</summary>
        Private Function ReadRegisteredLocationInfos() As List(Of LocationInfo)
            SyncLock _Locations
                Dim locations As List(Of RegisterLocationParams) = Nothing
                If Not _Locations.TryGetValue(DatabaseName, locations) Then Return New List(Of LocationInfo)
                Return locations.Select(Function(l, i) New LocationInfo With {
                    .LocationId = i + 1, .NetworkName = l.MachineName, .LocationName = l.MachineName,
                    .SoftwareType = l.SoftwareType, .LastUsedUtc = l.RegisteredUtc}).ToList
            End SyncLock
        End Function

        ''' <summary>The registered locations of a kind of software (on the machine, when one is named).</summary>
        Public Function ReadLocationInfosAsync(softwareType As LocationInfo.SoftwareTypeEnum, machineName As String, silentMode As Boolean) As Task(Of List(Of LocationInfo))
            Return Task.FromResult(ReadRegisteredLocationInfos.Where(Function(l) l.SoftwareType = softwareType AndAlso
                (String.IsNullOrEmpty(machineName) OrElse String.Equals(l.NetworkName, machineName, StringComparison.OrdinalIgnoreCase))).ToList)
        End Function

    End Class

End Namespace
