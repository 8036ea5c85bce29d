' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library (media engine core, not served by
' any registry): the media item members that part 005's media Web API (UpdatableMediaItem,
' MediaController .UpdateMediaItem: an item read and updated field by field) calls. Plain data, worked for real.
Namespace GaldeLio.MyriadMediaEngineCore6

    Partial Public Class MediaLength

        ''' <summary>An item's length as a client sees it: a timing from its start to its end.</summary>
        Public Shared Widening Operator CType(length As MediaLength) As MediaTiming
            If length Is Nothing Then Return Nothing
            Return New MediaTiming With {.Start = length.Start, .End = length.End}
        End Operator

        ''' <summary>A timing taken as an item's length: its start, end and the time between them.</summary>
        Public Shared Narrowing Operator CType(timing As MediaTiming) As MediaLength
            If timing Is Nothing Then Return Nothing
            Return New MediaLength With {.Start = timing.Start, .End = timing.End, .Length = timing.Length}
        End Operator

    End Class

    ''' <summary>The copyright details an item is given when it has none.</summary>
    Public Class MediaCopyright
        Inherits CopyrightInfo
    End Class

    Partial Public Class ItemSchedulingInfo
        ''' <summary>Schedulable on every day at every hour: no inhibit, and each day of the week with no restricted hours.</summary>
        Public Sub SetToDefaults()
            SchedulingInhibited = False
            DayHourRestrictions.Clear()
            For Each day As DayOfWeek In [Enum].GetValues(GetType(DayOfWeek))
                DayHourRestrictions(day) = New DayHourRestriction
            Next
        End Sub
    End Class

    Partial Public Class MediaItem

        ''' <summary>An item known by its media id alone (a related item of a rotator).</summary>
        Public Sub New(mediaId As Integer)
            Me.MediaId = mediaId
        End Sub

        ''' <summary>Removes the item's attributes for the station (0: those for all stations).</summary>
        Public Sub RemoveAllAttributes(stationId As Integer)
            ItemAttributes.RemoveAll(Function(attribute) attribute.StationId = stationId)
        End Sub

        ''' <summary>The station's scheduling of the item; with create, a new default one is added when the station has none.</summary>
        Public Function GetScheduling(stationId As Integer, create As Boolean) As ItemSchedulingInfo
            Dim scheduling As ItemSchedulingInfo = Nothing
            If Not ItemScheduling.TryGetValue(stationId, scheduling) AndAlso create Then
                scheduling = New ItemSchedulingInfo
                scheduling.SetToDefaults()
                ItemScheduling(stationId) = scheduling
            End If
            Return scheduling
        End Function

    End Class

End Namespace

Namespace GaldeLio.Multimedia6

    ''' <summary>An item's measured levels, as a new summary is made.</summary>
    Public Class LevelsSummary
        Inherits MyriadMediaEngineCore6.LevelsSummaryInfo
    End Class

End Namespace

Namespace GaldeLio.MyriadMediaEngineCore6

    Partial Public Class MediaItem

        ''' <summary>Whether the item's audio may only go to those allowed to hear it.</summary>
        Public Property IsSensitiveAudio As Boolean

        ''' <summary>The folder the item's files are in: the media client's (the temporary folder; no media store here).</summary>
        Public ReadOnly Property MediaFilesPath As String
            Get
                Return IO.Path.GetTempPath()
            End Get
        End Property

        ''' <summary>The item's audio file, as the media client names it (its id, six digits, .wav).</summary>
        Public ReadOnly Property AudioPath As String
            Get
                Return ItemFile(".wav")
            End Get
        End Property

        Public ReadOnly Property GraphicsPath As String
            Get
                Return ItemFile(".jpg")
            End Get
        End Property

        Public ReadOnly Property TextPath As String
            Get
                Return ItemFile(".txt")
            End Get
        End Property

        Public ReadOnly Property IMXPath As String
            Get
                Return ItemFile(".imx")
            End Get
        End Property

        Private Function ItemFile(extension As String) As String
            Return IO.Path.Combine(MediaFilesPath, MediaId.ToString("000000") & extension)
        End Function

        ''' <summary>One of the item's files (its length and times).</summary>
        Public Function GetAssociatedFile(filePath As String) As IO.FileInfo
            Return New IO.FileInfo(filePath)
        End Function

        ''' <summary>What the file's codec says of its audio: no audio engine reads it here, so nothing.</summary>
        Public Function GetAudioCodecMetaData(filePath As String) As Object
            Return Nothing
        End Function

    End Class

End Namespace
