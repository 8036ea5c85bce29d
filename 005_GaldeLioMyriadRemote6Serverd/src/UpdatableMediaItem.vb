Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.Multimedia6
Imports System.Windows.Media
Imports Newtonsoft.Json

''' <summary>
''' Enum-typed properties below use StringEnumConverter, so they are written as their names rather
''' than as numbers.
''' </summary>
<JsonObject(ItemNullValueHandling:=NullValueHandling.Include)>
Public Class UpdatableMediaItem

    Public Property MediaId As Integer
    Public Property Guid As Guid
    Public Property ExternalReference As String
    <JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    Public Property ItemType As MediaItemTypes
    <JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    Public Property ContentType As MediaContentTypesEnum
    Public Property ItemTitle As String
    Public Property AlbumTitle As String
    Public Property Artists As List(Of String)
    Public Property ItemDescription As String
    Public Property DisplayAs As String
    Public Property DisplayBy As String
    Public Property OriginalMediaLocation As String
    Public Property Levels As LevelInfo
    Public Property PerStationAttributes As List(Of MediaItemStationAttributesInfo)
    Public Property PerStationScheduling As List(Of MediaItemStationSchedulingInfo)
    Public Property IsSweeper As Boolean
    Public Property StartDateTimeUtc As DateTime?
    Public Property EndDateTimeUtc As DateTime?
    Public Property DeleteDateTimeUtc As DateTime?
    Public Property CreatedDateTimeUtc As DateTime?
    Public Property LastModifiedDateTimeUtc As DateTime?
    Public Property MostRecentPlayDateTimeUtc As DateTime?
    <JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    Public Property ItemStatus As MediaItem.ItemStatusFlags
    Public Property ItemStatusReference As String
    Public Property Notes As List(Of MediaNote)
    Public Property AudioFormat As AudioFormat
    Public Property TextColor As Color?
    Public Property BackColor As Color?
    Public Property CommandText As String
    Public Property FirstReleaseYear As Short?
    Public Property TotalLength As TimeSpan
    Public Property MediaLength As MediaTiming
    Public Property Intro As MediaTiming
    Public Property Hook As MediaTiming
    Public Property Extro As MediaTiming
    Public Property Loops As List(Of MediaLoopTiming)
    Public Property CustomFields As List(Of (Integer, String))
    Public Property MusicBrainzId As String
    Public Property TimeStretchOption As Integer
    Public Property RelatedItems As RelatedItemsInfo
    Public Property NowPlayingItems As List(Of MediaNowPlayingItem)
    Public Property BoundItemInfo As BoundItemInfo
    Public Property OutCue As String
    <JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    Public Property Ending As MediaEndingEnum
    Public Property CopyrightTitle As String
    Public Property Performer As String
    Public Property RecordingNumber As String
    Public Property RecordLabel As String
    Public Property ISRC As String
    Public Property License As String
    Public Property Composer As String
    Public Property Lyricist As String
    Public Property Publisher As String
    Public Property Promoter As String
    Public Property Address As String
    Public Property PRS As String
    Public Property CopyrightTotalDuration As TimeSpan?
    Public Property CopyrightMusicDuration As TimeSpan?
    Public Property CopyrightCustom As List(Of (Integer, String))

    ''' <summary>
    ''' Leaves every property at its type default, so reference-typed members and nullable dates are
    ''' Nothing.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' The attributes parameter maps a station id to that station's attribute definitions and is
    ''' used only to fill in attribute descriptions. It may be Nothing, in which case descriptions
    ''' keep whatever MediaItemAttributeInfo's constructor gave them.
    ''' </summary>
    Public Sub New(item As MediaItem,
                   attributes As Dictionary(Of Integer, List(Of StationAttribute)))

        ' A Nothing item yields the same empty instance as the parameterless constructor.
        If item Is Nothing Then Return

        MediaId = item.MediaId
        Guid = item.Guid
        ExternalReference = item.ExternalReference
        ItemType = item.ItemType
        ContentType = item.ContentType
        ItemTitle = item.ItemTitle
        AlbumTitle = item.AlbumTitle
        ' Only artist names are kept. With no artists, Artists stays Nothing rather than becoming
        ' an empty list.
        If HasItems(item.Artists) Then Me.Artists = item.Artists.Select(Function(a) a.ArtistName).ToList()
        ItemDescription = item.ItemDescription
        DisplayAs = item.DisplayAs
        DisplayBy = item.DisplayBy
        OriginalMediaLocation = item.OriginalMediaLocation
        ' Levels is always non-null. Without source levels it is a fresh LevelInfo, and the
        ' summary fields are read through ?. because LevelsSummary itself may be absent.
        If item.Levels IsNot Nothing Then
            Dim l As New LevelInfo
            l.CustomGaindB = item.Levels?.CustomGaindB
            l.LeftMaxdB = item.Levels?.LevelsSummary?.LeftMaxdB
            l.RightMaxdB = item.Levels?.LevelsSummary?.RightMaxdB
            l.LeftRMSClassic = item.Levels?.LevelsSummary?.LeftRMSClassic
            l.RightRMSClassic = item.Levels?.LevelsSummary?.RightRMSClassic
            Levels = l
        Else
            Levels = New LevelInfo
        End If

        ' Produces one entry per distinct StationId, in the order each station first appears. For
        ' example, attributes on stations 1, 2, 1 give two entries: station 1 with two attributes
        ' and station 2 with one.
        PerStationAttributes = item.ItemAttributes.GroupBy(Function(attr) attr.StationId,
                                                   Function(StationId, a) New With {.StationId = StationId, .attrs = a}) _
                               .Select(Function(a) New MediaItemStationAttributesInfo With {
                                           .StationId = a.StationId,
                                           .Attributes = a.attrs.Select(Function(f) New MediaItemAttributeInfo(f)).ToList()}) _
                               .ToList()

        If HasItems(PerStationAttributes) Then
            ' Descriptions are resolved only when both lists have content, and each attribute
            ' needs an entry for its station in the lookup.
            If attributes IsNot Nothing AndAlso HasItems(attributes) Then
                For Each StationAttribute As MediaItemStationAttributesInfo In PerStationAttributes
                    For Each psattr As MediaItemAttributeInfo In StationAttribute.Attributes
                        Dim attrlst As List(Of StationAttribute) = Nothing
                        If attributes.TryGetValue(StationAttribute.StationId, attrlst) Then
                            ' A definition matches on the media item's type plus the attribute's
                            ' type and number. The first match wins, and if nothing matches the
                            ' description is left unchanged.
                            Dim attr As StationAttribute = attrlst.FirstOrDefault(Function(a) a.ItemType = item.ItemType AndAlso a.AttributeType = psattr.Type AndAlso a.AttributeNumber = psattr.Number)
                            If attr IsNot Nothing Then
                                psattr.Description = attr.Description
                            End If
                        End If
                    Next
                Next
            End If
        End If

        ' Always a non-null list with one entry per key of item.ItemScheduling, where the key is
        ' the station id.
        PerStationScheduling = New List(Of MediaItemStationSchedulingInfo)
        For Each k In item.ItemScheduling
            ' The flag is inverted: an inhibited station is reported with AllowedToSchedule =
            ' False.
            Dim sch As New PerStationSchedulingInfo() With {
                                    .AllowedToSchedule = Not k.Value.SchedulingInhibited,
                                    .DayRestrictions = New List(Of DayHourRestrictionInfo)
                                }
            If HasItems(k.Value.DayHourRestrictions) Then
                For Each dhr In k.Value.DayHourRestrictions
                    Dim drInfo As New DayHourRestrictionInfo() With {.DayOfWeek = dhr.Key, .HourRestrictions = New List(Of Integer)}
                    ' The hour restrictions are moved as a single value through the Get/Set pair
                    ' rather than by copying the empty HourRestrictions list created just above.
                    drInfo.SetDayHourRestrictionValue(dhr.Value.GetDayHourRestrictionValue())
                    sch.DayRestrictions.Add(drInfo)
                Next
            End If
            PerStationScheduling.Add(New MediaItemStationSchedulingInfo() With {.StationId = k.Key, .Info = sch})
        Next

        IsSweeper = item.IsSweeper

        Ending = item.Ending
        OutCue = item.OutCue

        ' ToUniversalTime leaves a Utc-kind value unchanged and treats Unspecified as local time.
        ' Source dates without a value leave the matching property Nothing.
        If item.StartDateTime.HasValue Then StartDateTimeUtc = item.StartDateTime.Value.ToUniversalTime()
        If item.EndDateTime.HasValue Then EndDateTimeUtc = item.EndDateTime.Value.ToUniversalTime()
        If item.DeleteDateTime.HasValue Then DeleteDateTimeUtc = item.DeleteDateTime.Value.ToUniversalTime()
        If item.CreatedDateTime.HasValue Then CreatedDateTimeUtc = item.CreatedDateTime.Value.ToUniversalTime()
        If item.LastModifiedDateTime.HasValue Then LastModifiedDateTimeUtc = item.LastModifiedDateTime.Value.ToUniversalTime()
        ' The source value already has a Utc name but is still passed through ToUniversalTime,
        ' which has no effect if its Kind is Utc.
        If item.MostRecentPlayDateTimeUtc.HasValue Then MostRecentPlayDateTimeUtc = item.MostRecentPlayDateTimeUtc.Value.ToUniversalTime()
        ItemStatus = item.ItemStatus
        ItemStatusReference = item.ItemStatusReference
        If HasItems(item.Notes) Then
            ' ToList puts the notes into a new list, so later changes to this list do not alter
            ' item.Notes.
            Notes = item.Notes.ToList()
        End If
        AudioFormat = item.AudioFormat
        ' Colors are emitted only when they differ from the MediaItem defaults. A Nothing color
        ' therefore means "default".
        If item.TextColor <> MediaItem.DefaultTextColor Then TextColor = item.TextColor
        If item.BackColor <> MediaItem.DefaultBackColor Then BackColor = item.BackColor
        CommandText = item.CommandText

        MusicBrainzId = item.MusicBrainzId
        If item.Copyright IsNot Nothing Then
            With item.Copyright
                CopyrightTitle = .CopyrightTitle
                Performer = .Performer
                RecordingNumber = .RecordingNumber
                RecordLabel = .RecordLabel
                ISRC = .ISRC
                License = .License
                Composer = .Composer
                Lyricist = .Lyricist
                Publisher = .Publisher
                Promoter = .Promoter
                Address = .Address
                PRS = .PRS
                ' A duration is set only when an override flag says it exists; otherwise it stays
                ' Nothing.
                If .HasTotalDurationOverride Then CopyrightTotalDuration = .TotalDuration
                If .HasMusicDurationOverride Then CopyrightMusicDuration = .MusicDuration
                If .Custom1 IsNot Nothing Then
                    If CopyrightCustom Is Nothing Then CopyrightCustom = New List(Of (Integer, String))
                    CopyrightCustom.Add((1, .Custom1))
                End If
                If .Custom2 IsNot Nothing Then
                    If CopyrightCustom Is Nothing Then CopyrightCustom = New List(Of (Integer, String))
                    CopyrightCustom.Add((2, .Custom2))
                End If
                If .Custom3 IsNot Nothing Then
                    If CopyrightCustom Is Nothing Then CopyrightCustom = New List(Of (Integer, String))
                    CopyrightCustom.Add((3, .Custom3))
                End If
                If .Custom4 IsNot Nothing Then
                    If CopyrightCustom Is Nothing Then CopyrightCustom = New List(Of (Integer, String))
                    CopyrightCustom.Add((4, .Custom4))
                End If
            End With
        End If

        FirstReleaseYear = item.FirstReleaseYear

        TotalLength = item.TotalLength
        ' Timing objects are never Nothing here, and a missing source timing becomes a new default
        ' MediaTiming.
        Me.MediaLength = If(item.MediaLength, New MediaTiming)
        Me.Intro = If(item.Intro, New MediaTiming)
        Me.Hook = If(item.Hook, New MediaTiming)
        Me.Extro = If(item.Extro, New MediaTiming)
        ' Loops is always a list, empty when the source has none.
        If HasItems(item.Loops) Then
            Me.Loops = item.Loops.ToList()
        Else
            Me.Loops = New List(Of MediaLoopTiming)
        End If
        If HasItems(item.CustomFields) Then
            For Each k In item.CustomFields
                If Me.CustomFields Is Nothing Then Me.CustomFields = New List(Of (Integer, String))
                Me.CustomFields.Add((k.Key, k.Value))
            Next
        Else
            Me.CustomFields = New List(Of (Integer, String))
        End If
        TimeStretchOption = item.TimeStretchOption
        ' Related items are reduced to their MediaIds plus the selected index. Otherwise
        ' RelatedItems is an empty RelatedItemsInfo, never Nothing.
        If HasItems(item.RelatedMediaItems) Then
            RelatedItems = New RelatedItemsInfo() With {.RelatedMediaItems = item.RelatedMediaItems.Select(Function(r) r.MediaId).ToList(),
                                       .SelectedRelatedMediaItemIndex = item.SelectedRelatedMediaItemIndex}
        Else
            RelatedItems = New RelatedItemsInfo()
        End If
        ' Assigned directly from the item with no conversion or emptiness check.
        NowPlayingItems = item.NowPlayingItems

        'BoundItemInfo section
        BoundItemInfo = New BoundItemInfo With {.BoundItemMediaId = item.BoundItemMediaId,
                            .BoundItemPosition = item.BoundItemPosition}

    End Sub

End Class
