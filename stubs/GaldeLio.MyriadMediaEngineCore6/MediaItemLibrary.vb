' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library, which no registry serves: the
' media item's library members (ids, the imported file, notes, attributes, the rotating-list kind)
' that the database library's callers (parts 001, 005, 009) use, so that one MediaItem serves the
' engine and the library, with the note types it holds. Plain data.
Namespace GaldeLio.MyriadMediaEngineCore6

    Partial Public Class MediaItem

        Public Enum MediaContentTypeEnum
            Normal = 0
            RotatingList = 1
        End Enum

        ''' <summary>The media id under the other names callers use (Reference, Id).</summary>
        Public Property Id As Integer
            Get
                Return MediaId
            End Get
            Set(value As Integer)
                MediaId = value
            End Set
        End Property

        Public Property Reference As Integer
            Get
                Return MediaId
            End Get
            Set(value As Integer)
                MediaId = value
            End Set
        End Property

        ''' <summary>The file the item's audio was imported from.</summary>
        Public Property OriginalMediaLocation As String = ""

        ''' <summary>The item's first note of the type (any date, or one in force at the date given); Nothing when it has none.</summary>
        Public Function GetFirstAvailableNote(noteType As NoteType.NotesTypeEnum, Optional atDateUtc As Date? = Nothing) As MediaNote
            Return Notes.FirstOrDefault(Function(n) n.NoteType IsNot Nothing AndAlso n.NoteType = noteType AndAlso
                                            (Not atDateUtc.HasValue OrElse n.IsValidAt(atDateUtc.Value.ToLocalTime)))
        End Function

        ''' <summary>Sets the item's first attribute of that type at the station (for example its category).</summary>
        Public Sub SetFirstAttribute(stationReference As Integer, attributeType As AttributeTypeInfo.AttributesTypeEnum, value As Integer)
            Dim first = ItemAttributes.FirstOrDefault(Function(a) a.StationId = stationReference AndAlso a.AttributeType = attributeType)
            If first IsNot Nothing Then first.AttributeNumber = value Else ItemAttributes.Add(New ItemAttribute(stationReference, attributeType, 0, value) With {.AttributeIndex = 1})
        End Sub

        ''' <summary>A shallow copy of the item.</summary>
        Public Function MemberwiseCopy() As MediaItem
            Return DirectCast(MemberwiseClone(), MediaItem)
        End Function

    End Class

    Partial Public Class MediaTiming
        Public ReadOnly Property HasLength As Boolean
            Get
                Return Length > TimeSpan.Zero
            End Get
        End Property
    End Class

    Public Class AttributeTypeInfo
        Public Enum AttributesTypeEnum
            ItemCategory = 1
            Category = 1
            AttCategory = 1
            AttType = 2
            AttGender = 3
            AttEra = 4
            AutoPlay
            PlayCount
            ArtistAttribute
            SongAttribute
            ContentGroups
            Other
            StopSetCategory
            BelongsToCategory
            Media
        End Enum
    End Class


    ''' <summary>A note on a media item (a script, a comment), in force between its dates when it has them.</summary>
    Public Class MediaNote
        Public Sub New()
        End Sub

        Public Sub New(notes As String, type As NoteType.NotesTypeEnum)
            Me.Notes = notes
            NoteType = New NoteType With {.NotesType = type}
        End Sub

        Public Property Notes As String = ""
        Public Property NoteType As NoteType
        Public Property StartDateTime As Date?
        Public Property EndDateTime As Date?

        Public Function IsValidAt(time As Date) As Boolean
            Return (Not StartDateTime.HasValue OrElse StartDateTime.Value <= time) AndAlso (Not EndDateTime.HasValue OrElse EndDateTime.Value >= time)
        End Function

        Public ReadOnly Property IsValidNow As Boolean
            Get
                Return IsValidAt(Date.Now)
            End Get
        End Property
    End Class

    Public Class NoteType
        Public Enum NotesTypeEnum
            Script = 1
            Comment = 2
            CommentNote = 2
            Media = 3
            Other = 4
            Story = 5
            Web = 6
        End Enum

        Public Property NotesType As NotesTypeEnum

        Public Shared Operator =(left As NoteType, right As NotesTypeEnum) As Boolean
            Return left IsNot Nothing AndAlso left.NotesType = right
        End Operator

        Public Shared Operator <>(left As NoteType, right As NotesTypeEnum) As Boolean
            Return Not left = right
        End Operator
    End Class

End Namespace
