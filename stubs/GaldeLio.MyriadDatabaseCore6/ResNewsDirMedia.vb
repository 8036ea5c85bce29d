' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (Myriad database client, not served
' by any registry): media packets and future moves that part 005's pieces read and write (kept in
' memory), the note types media items can have, story and bulletin list entries made from a story
' or bulletin, the news-enabled stations question with its silent flag, the database's log folder
' and media settings, and an importer group's log folder by reference.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadDatabase

        ''' <summary>The note types media items can have.</summary>
        Public Function ReadNoteTypesAsync() As Task(Of List(Of NoteType))
            Return Task.FromResult([Enum].GetValues(GetType(NoteType.NotesTypeEnum)).Cast(Of NoteType.NotesTypeEnum)().Distinct().
                                   Select(Function(t) New NoteType With {.NotesType = t}).ToList())
        End Function

    End Class

    Partial Public Class MyriadMedia

        Private ReadOnly _Packets As New List(Of Packets.MediaPacketInfo)
        Private ReadOnly _FutureMoves As New List(Of FutureMoves.MediaItemFutureMove)

        Public Function ReadAllMediaPacketsViewModelAsync(stationId As Integer, itemType As MyriadCore6.MediaItemTypes?, categoryNumber As Integer?, readPacketItems As Boolean) As Task(Of ObjectResult(Of List(Of Packets.MediaPacketViewModel)))
            SyncLock _Packets
                Return Task.FromResult(New ObjectResult(Of List(Of Packets.MediaPacketViewModel))(_Packets.Where(Function(p) p.StationId = stationId).
                    Select(Function(p) New Packets.MediaPacketViewModel With {.Info = CloneObject.CloneEx(p)}).ToList()))
            End SyncLock
        End Function

        Public Function ReadMediaPacketViewModelAsync(packetReference As Integer) As Task(Of ObjectResult(Of Packets.MediaPacketViewModel))
            SyncLock _Packets
                Dim found = _Packets.FirstOrDefault(Function(p) p.Reference = packetReference)
                If found Is Nothing Then Return Task.FromResult(New ObjectResult(Of Packets.MediaPacketViewModel)(Nothing, $"No media packet has reference {packetReference}"))
                Return Task.FromResult(New ObjectResult(Of Packets.MediaPacketViewModel)(New Packets.MediaPacketViewModel With {.Info = CloneObject.CloneEx(found)}))
            End SyncLock
        End Function

        Public Function WriteMediaPacketInfoAsync(packet As Packets.MediaPacketInfo) As Task(Of IntegerResult)
            If packet Is Nothing Then Return Task.FromResult(New IntegerResult(0, "No media packet was supplied."))
            SyncLock _Packets
                If packet.Reference <= 0 Then packet.Reference = If(_Packets.Any, _Packets.Max(Function(p) p.Reference), 0) + 1
                _Packets.RemoveAll(Function(p) p.Reference = packet.Reference)
                _Packets.Add(CloneObject.CloneEx(packet))
            End SyncLock
            Return Task.FromResult(New IntegerResult(packet.Reference))
        End Function

        Public Function ReadMediaItemFutureMoveAsync(reference As Integer) As Task(Of ObjectResult(Of FutureMoves.MediaItemFutureMove))
            SyncLock _FutureMoves
                Dim found = _FutureMoves.FirstOrDefault(Function(m) m.Reference = reference)
                If found Is Nothing Then Return Task.FromResult(New ObjectResult(Of FutureMoves.MediaItemFutureMove)(Nothing, $"No future move has reference {reference}"))
                Return Task.FromResult(New ObjectResult(Of FutureMoves.MediaItemFutureMove)(CloneObject.CloneEx(found)))
            End SyncLock
        End Function

        Public Function ReadMediaItemFutureMovesViewModelsAsync(mediaId As Integer, mediaItemType As MyriadCore6.MediaItemTypes, attributesStationId As Integer?) As Task(Of MediaItemFutureMoveInfoResult)
            SyncLock _FutureMoves
                Return Task.FromResult(New MediaItemFutureMoveInfoResult(_FutureMoves.Where(Function(m) m.MediaId = mediaId).Select(Function(m) CloneObject.CloneEx(m)).ToList()))
            End SyncLock
        End Function

        Public Function WriteMediaItemFutureMoveAsync(futureMove As FutureMoves.MediaItemFutureMove, silentMode As Boolean) As Task(Of BooleanResult)
            If futureMove Is Nothing Then Return Task.FromResult(New BooleanResult(False, "No future move was supplied."))
            SyncLock _FutureMoves
                If futureMove.Reference <= 0 Then futureMove.Reference = If(_FutureMoves.Any, _FutureMoves.Max(Function(m) m.Reference), 0) + 1
                _FutureMoves.RemoveAll(Function(m) m.Reference = futureMove.Reference)
                _FutureMoves.Add(CloneObject.CloneEx(futureMove))
            End SyncLock
            Return Task.FromResult(New BooleanResult(True))
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class DatabaseSettings
        Public Property Media As New MyriadDatabaseBase.MediaSettings

        ''' <summary>Sets what a cloud station's settings must be; no such requirement is known here, so nothing changes.</summary>
        Public Sub EnforceCloudSettingRequirements(silentMode As Boolean)
        End Sub
    End Class

    Partial Public Class MyriadDatabaseBase
        Partial Public Class MediaSettings
            Public Property PeakFilesEnabled As Boolean
            Public Property PeakFilesCreateOnImport As Boolean
            Public Property ExportCueSheetInformation As Boolean
            Public Property ExportCueSheetFileFormat As Integer
            Public Property PreviewAudioFormat As New Multimedia6.AudioFormat
            Public Property ExportTransportFileAudioFormat As New Multimedia6.AudioFormat
            Public Property UsePreviewAudioFormat As Boolean
            Public Property RemoteHighQualityAudioFormat As New Multimedia6.AudioFormat
        End Class
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.ImporterGroups

    Partial Public Class ImporterGroup
        ''' <summary>A group's own log folder under the base path (as the group's GetLogPath gives it).</summary>
        Public Shared Function GetLogPath(basePath As String, groupReference As Integer) As String
            Return IO.Path.Combine(If(basePath, ""), "AutoImporter", $"Group{groupReference}")
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>Whether and how a station's database is in the cloud.</summary>
    Public Enum CloudSubscriptionEnum
        NotInCloud = 0
    End Enum

    Partial Public Class MyriadDatabase

        Public Function ReadAllFeaturesEnabledStationsAsync(stationType As StationInfo.StationTypeEnum, features As Stations.EnablerCodeFeaturesFlags, silentMode As Boolean) As Task(Of List(Of StationInfo))
            Return ReadAllFeaturesEnabledStationsAsync(stationType, features)
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.News.Stories

    Partial Public Class StoryInfo

        Public Sub New()
        End Sub

        ''' <summary>What a story list shows of the story.</summary>
        Public Sub New(story As Story)
            If story Is Nothing Then Exit Sub
            For Each p In GetType(StoryInfo).GetProperties().Where(Function(x) x.CanRead AndAlso x.CanWrite AndAlso x.GetIndexParameters().Length = 0)
                p.SetValue(Me, p.GetValue(story))
            Next
        End Sub

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.News.Bulletins

    Partial Public Class BulletinInfo

        Public Sub New()
        End Sub

        ''' <summary>What a bulletin list shows of the bulletin.</summary>
        Public Sub New(bulletin As Bulletin)
            If bulletin Is Nothing Then Exit Sub
            Reference = bulletin.Reference
            Title = bulletin.Title
            Category = bulletin.Category
            CreatedDateUtc = bulletin.CreatedDateUtc
            LastModifiedDateUtc = bulletin.LastModifiedDateUtc
            IsEdited = bulletin.IsEdited
            IsLocked = bulletin.IsLocked
        End Sub

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class SharedSettings
        Partial Public Class FileLocationsClass
            ''' <summary>The general log folder.</summary>
            Public ReadOnly Property Logs As String
                Get
                    Return GetLogPath(LogPathTypeEnum.General)
                End Get
            End Property
        End Class
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadDatabaseBase
        ''' <summary>The user the database was opened for.</summary>
        Public Property CurrentUser As MyriadUser
    End Class

End Namespace
