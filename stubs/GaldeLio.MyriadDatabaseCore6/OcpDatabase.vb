' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' log item, media lookups, station and database members that part 003 (the now-playing outputs daemon)
' reads. Log items are plain data whose XML form carries all their fields (so a copy made through
' SetXml reads the same values back); the database keeps what is written in memory and reads it
' back, and what nothing wrote reads as empty (no SQL Server runs here).
Imports System.Xml.Linq
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class LogItem

        Public Enum AutoTrimModeEnum
            Off
            [On]
            UseTimeStretch = 2
            None = Off
        End Enum

        Public Property Reference As Integer
        Public Property MediaId As Integer
        Public Property ItemType As MyriadItemTypes
        Public Property EffectiveItemType As MyriadItemTypes
        Public Property ItemTitleId As Integer
        Public Property ItemReference As Integer
        Public Property ItemNumber As Integer
        Public Property Artists As New List(Of MyriadMediaEngineCore6.ArtistInfo)
        Public Property Notes As New List(Of MediaNote)
        Public Property EffectiveMainLength As TimeSpan
        Public Property EstimatedStartDateTimeUtc As Date
        Public Property EstimatedEndUtc As Date
        Public Property ReferenceDateTimeUtc As Date
        Public Property LastModifiedDateTime As Date
        Public Property PlayedDateTime As Date
        Public Property PlayedLocation As Integer
        Public Property ChainType As LogItemChainTypeEnum
        Public Property AutoTrimMode As AutoTrimModeEnum
        Public Property InformationLevel As Integer
        Public Property ExtSchedulerReference As String = ""
        Public Property MediaExternalReference As String = ""
        Public Property HasAutoTrim As Boolean
        Public Property HasExtroOffset As Boolean
        Public Property HasFadeOut As Boolean
        Public Property HasPlayed As Boolean
        Public Property IsDroppable As Boolean
        Public Property IsEditableByRemoteUser As Boolean
        Public Property IsLocked As Boolean
        Public Property IsTrimmable As Boolean
        Public Property SaveNeeded As Boolean

        Public ReadOnly Property HasLength As Boolean
            Get
                Return EffectiveMainLength > TimeSpan.Zero
            End Get
        End Property

        Public ReadOnly Property HasNotes As Boolean
            Get
                Return If(Notes?.Any, False)
            End Get
        End Property

        ''' <summary>The item's information lines (0-based); "" for a line it does not have.</summary>
        Public Property InformationStrings As New List(Of String)

        ''' <summary>The item's numeric information values (0-based), such as its category number; 0 for one it does not have.</summary>
        Public Property InformationValues As New List(Of Integer)

        Public Property Information(index As Integer) As Integer
            Get
                Return If(index >= 0 AndAlso index < InformationValues.Count, InformationValues(index), 0)
            End Get
            Set(value As Integer)
                While InformationValues.Count <= index
                    InformationValues.Add(0)
                End While
                InformationValues(index) = value
            End Set
        End Property

        Public Property InformationString(index As Integer) As String
            Get
                Return If(index >= 0 AndAlso index < InformationStrings.Count, InformationStrings(index), "")
            End Get
            Set(value As String)
                While InformationStrings.Count <= index
                    InformationStrings.Add("")
                End While
                InformationStrings(index) = value
            End Set
        End Property

        Public Function ItemTypeDescription(Optional index As Integer = 0) As String
            Return ItemType.ToString
        End Function

        Public Function ChainTypeDescription(Optional descriptionType As ItemDescriptionTypeEnum = ItemDescriptionTypeEnum.ItemTypeOnly) As String
            Return ChainType.ToString
        End Function

        ''' <summary>The item as XML: each plain field (an element named after it), its artists, notes, information values and media item.</summary>
        Public Function Xml() As XElement
            Dim el As New XElement("logItem", PlainXml.ToElements(Me, GetType(LogItem)))
            el.Add(Artists.Select(Function(artist) New XElement("artist", PlainXml.ToElements(artist, artist.GetType))))
            el.Add(Notes.Select(Function(note) New XElement("note", PlainXml.ToElements(note, note.GetType), New XElement("notesType", note.NoteType?.NotesType))))
            el.Add(InformationStrings.Select(Function(text) New XElement("informationString", text)))
            el.Add(InformationValues.Select(Function(value) New XElement("informationValue", value)))
            If MediaItem IsNot Nothing Then el.Add(MediaItem.Xml())
            Return el
        End Function

        ''' <summary>A note read back from its element: its plain fields and its type.</summary>
        Private Shared Function ReadNote(el As XElement) As MediaNote
            Dim note = PlainXml.SetFromElements(New MediaNote, GetType(MediaNote), el)
            Dim notesType = el.Element("notesType")?.Value
            If Not String.IsNullOrEmpty(notesType) Then note.NoteType = New NoteType With {.NotesType = CType([Enum].Parse(GetType(NoteType.NotesTypeEnum), notesType), NoteType.NotesTypeEnum)}
            Return note
        End Function

        Public Function SetXml(el As XElement) As Boolean
            If el Is Nothing Then Return False
            PlainXml.SetFromElements(Me, GetType(LogItem), el)
            Artists = el.Elements("artist").Select(Function(a) PlainXml.SetFromElements(New MyriadMediaEngineCore6.ArtistInfo, GetType(MyriadMediaEngineCore6.ArtistInfo), a)).ToList
            Notes = el.Elements("note").Select(Function(n) ReadNote(n)).ToList
            InformationStrings = el.Elements("informationString").Select(Function(i) i.Value).ToList
            InformationValues = el.Elements("informationValue").Select(Function(i) CInt(i)).ToList
            Dim mediaEl = el.Element("mediaItem")
            If mediaEl IsNot Nothing Then
                MediaItem = New MyriadMediaEngineCore6.MediaItem
                MediaItem.SetXml(mediaEl, True)
            End If
            Return True
        End Function

        Public Function SetXml(xmlText As String) As Boolean
            If String.IsNullOrWhiteSpace(xmlText) Then Return False
            Return SetXml(XElement.Parse(xmlText))
        End Function

    End Class

    Partial Public Class StationInfo
        Public Property IsEnabled As Boolean = True
        Public Property CallSign As String = ""
        Public Property Tagline As String = ""
    End Class

    Partial Public Class MyriadUser
        Public Property MyriadPermissions As MyriadPermissions
    End Class

    Partial Public Class StationSettings

        Public Class NowPlayingSettings
            Public Property SendNowPlayingToMediaEngine As Boolean
        End Class

        Private ReadOnly _NumericSettings As New Dictionary(Of String, Integer)

        Public Property NowPlaying As New NowPlayingSettings

        Public Property NumericSetting(name As String) As Integer
            Get
                Dim value As Integer
                _NumericSettings.TryGetValue(name, value)
                Return value
            End Get
            Set(value As Integer)
                _NumericSettings(name) = value
            End Set
        End Property

    End Class

    Partial Public Class MyriadDatabase

        ''' <summary>The database's OCP store (that of every instance opened on its name).</summary>
        Public ReadOnly Property OcpStorage As OCP.OcpStorage
            Get
                Return StationData.Ocp
            End Get
        End Property

        ''' <summary>A station attribute by type and number, as written; Nothing when none was.</summary>
        Public Function GetStationAttribute(attributesId As Integer, itemType As MyriadItemTypes, attributeType As AttributeTypeInfo.AttributesTypeEnum, number As Integer) As StationAttribute
            Return ReadStoredStationAttributes(attributesId, itemType, attributeType).FirstOrDefault(Function(a) a.AttributeNumber = number)
        End Function

        Public Function ReadStationSettings(stationId As Integer) As ObjectResult(Of StationSettings)
            Return New ObjectResult(Of StationSettings)(GetStationSettings(stationId, True))
        End Function

    End Class

    Partial Public Class MyriadMedia

        ''' <summary>A media item by id, as the database's media store holds it (Nothing when none was written).</summary>
        Public Function ReadItem(mediaId As Integer, stationId As Integer) As MyriadMediaEngineCore6.MediaItem
            Return ReadItem(mediaId, True)
        End Function

        ''' <summary>An artist's external accounts: none was written, so an empty list.</summary>
        Public Function ReadArtistExternalInfoAsync(artistId As Integer) As Task(Of ObjectResult(Of List(Of MyriadMediaEngineCore6.ArtistExternalInfo)))
            Return Task.FromResult(New ObjectResult(Of List(Of MyriadMediaEngineCore6.ArtistExternalInfo))(New List(Of MyriadMediaEngineCore6.ArtistExternalInfo)))
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Stations

    Partial Public Class StationEnablerCodeInfo
        ''' <summary>Whether the code enables the now-playing outputs (OCP).</summary>
        Public Property Ocp As Boolean
        Public Property OcpPro As Boolean
        Public Property AvailableFeaturesLine As String = ""
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class SharedSettings
        Partial Public Class FileLocationsClass
            ''' <summary>The folder of the social-post insert files.</summary>
            Public Property Social As String = ""
        End Class
    End Class

    ''' <summary>The station portal's web service: its address (set by the program; empty here) for the now-playing posts.</summary>
    Partial Public Class BroadcastDotRadio
        Public Shared Property ApiServerBaseUrl As String = ""
    End Class

    ''' <summary>The station portal's station lookup (part 003's GaldeLio output): not reachable here, so no information.</summary>
    Partial Public Class GarnoBex
        Public Class StationInformation
            Public Property StationName As String = ""
            Public Property Webroot As String
        End Class
        Public Shared Function ReadStationInformationAsync(apiKey As String) As Task(Of ObjectResult(Of StationInformation))
            Return Task.FromResult(New ObjectResult(Of StationInformation) With {.FailMessage = "The station portal is not reachable."})
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Public Module OcpStationInfoExtensions

        ''' <summary>Whether the station is a training station; no station info here says so, so False.</summary>
        <Runtime.CompilerServices.Extension>
        Public Function IsTrainingStation(station As StationInfo) As Boolean
            Return False
        End Function

    End Module

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>
    ''' A class's plain values (text, numbers, flags, enums, dates, lengths) as child elements named after its settable
    ''' properties, and back: log items copied through their XML, output settings read from a row's settings XML.
    ''' </summary>
    Friend Module PlainXml

        Private Function PlainProperties(type As Type) As IEnumerable(Of Reflection.PropertyInfo)
            Return type.GetProperties.Where(Function(p) p.CanRead AndAlso p.CanWrite AndAlso p.GetIndexParameters.Length = 0 AndAlso IsPlain(If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType)))
        End Function

        Private Function IsPlain(type As Type) As Boolean
            Return type.IsPrimitive OrElse type.IsEnum OrElse type Is GetType(String) OrElse type Is GetType(Date) OrElse type Is GetType(TimeSpan) OrElse type Is GetType(Decimal)
        End Function

        ''' <summary>One element a set property; those holding Nothing are left out.</summary>
        Friend Function ToElements(source As Object, type As Type) As IEnumerable(Of XElement)
            Return From p In PlainProperties(type) Let value = p.GetValue(source) Where value IsNot Nothing
                   Select New XElement(p.Name, If(TypeOf value Is Date, System.Xml.XmlConvert.ToString(CDate(value), System.Xml.XmlDateTimeSerializationMode.RoundtripKind),
                                                  If(TypeOf value Is IFormattable, DirectCast(value, IFormattable).ToString(Nothing, Globalization.CultureInfo.InvariantCulture), value.ToString)))
        End Function

        ''' <summary>Sets each plain property from the child element of its name (case aside); properties with no element keep their values.</summary>
        Friend Function SetFromElements(Of T)(target As T, type As Type, el As XElement) As T
            For Each p In PlainProperties(type)
                Dim valueEl = el.Elements.FirstOrDefault(Function(e) e.Name.LocalName.Equals(p.Name, StringComparison.OrdinalIgnoreCase))
                If valueEl IsNot Nothing Then p.SetValue(target, ToValue(valueEl.Value.Trim, If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType)))
            Next
            Return target
        End Function

        Private Function ToValue(text As String, type As Type) As Object
            If type.IsEnum Then Return [Enum].Parse(type, text, True)
            If type Is GetType(Date) Then Return System.Xml.XmlConvert.ToDateTime(text, System.Xml.XmlDateTimeSerializationMode.RoundtripKind)
            If type Is GetType(TimeSpan) Then Return TimeSpan.Parse(text, Globalization.CultureInfo.InvariantCulture)
            If type Is GetType(Boolean) Then Return text = "1" OrElse text.Equals("true", StringComparison.OrdinalIgnoreCase)
            Return Convert.ChangeType(text, type, Globalization.CultureInfo.InvariantCulture)
        End Function

    End Module

End Namespace
