' Wraps a LogItem so its state can be read as plain strings. Boolean flags become "1" or "", unset
' dates become "", and date-times are written in the round-trip "o" format in UTC or local time.
' Many properties declared here shadow a base member of the same name with a String-typed one, so
' the typed values are reached through MyBase, BaseXml and the
' Get/SetBaseEstimatedStartDateTimeUtc pair. A separate OcpMediaItem in MediaItem is filled from
' the base media item's XML by the constructors and by SetXml, and the end-type properties read
' from it. GetProperties lists the readable public instance properties for callers that read them
' by reflection.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Xml
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Namespace Formats
Public Class OcpLogItem
    Inherits LogItem
#Region "Constants"
#End Region

#Region "Member Variables"
#End Region

#Region "Constructors"


    ''' <summary>
    ''' Separate from the base class's media item: it is filled only by copying XML from that item,
    ''' so it reflects the base item as of the last constructor or SetXml call, not later base
    ''' changes.
    ''' </summary>
    Public Property MediaItem As New OcpMediaItem

    Public Sub New()
        MyBase.New
    End Sub

    Public Sub New(logItem As LogItem)
        Me.New()
        _MediaItem = New OcpMediaItem
        If logItem IsNot Nothing Then
            ' Calls the base SetXml directly, so the re-parse and CheckContentExists step done in
            ' this class's SetXml overload is not run during construction.
            MyBase.SetXml(logItem.Xml)
            If logItem.MediaItem IsNot Nothing Then _MediaItem.SetXml(logItem.MediaItem.Xml())
        End If
    End Sub

    ''' <summary>
    ''' For an OcpLogItem argument, overload resolution picks this constructor over the LogItem one.
    ''' </summary>
    Public Sub New(logItem As OcpLogItem)
        Me.New()
        If logItem IsNot Nothing Then
            ' The cast makes .Xml and .MediaItem resolve to the base members (an XML element and
            ' the base media item) instead of the String Xml and OcpMediaItem MediaItem declared
            ' here.
            With DirectCast(logItem, LogItem)
                MyBase.SetXml(.Xml)
                If .MediaItem IsNot Nothing Then _MediaItem.SetXml(.MediaItem.Xml())
            End With
        End If
    End Sub
#End Region

#Region "Destructors"
#End Region

#Region "Events"
#End Region

#Region "Event Handlers"
#End Region

#Region "Subs & Functions"

    ''' <summary>
    ''' This refreshes the media item held by the base class and copies it into the MediaItem
    ''' property declared here. If the base SetXml fails, the media item is left untouched and False is returned.
    ''' </summary>
    Public Overloads Function SetXml(ByVal el As XElement) As Boolean
        ' The function name doubles as the result variable, so each assignment below overwrites
        ' the earlier outcome.
        SetXml = MyBase.SetXml(el)
        If SetXml AndAlso MyBase.MediaItem IsNot Nothing Then
            ' Re-parses the base media item from its own XML with the extra True argument; the
            ' result replaces the base SetXml result.
            SetXml = CBool(MyBase.MediaItem.SetXml(MyBase.MediaItem.Xml(), True))
            MyBase.MediaItem.CheckContentExists()
            ' Copies the refreshed base media item into MediaItem, which ActualEndType and
            ' ActualEndTypeDescription read.
            _MediaItem.SetXml(MyBase.MediaItem.Xml())
        End If
    End Function

#End Region

#Region "Public Subs And Functions"
#End Region

#Region "Private Subs And Functions"
#End Region

#Region "Protected Subs And Functions"
#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Shadows the base Xml with its serialized text; code that needs the element itself uses
    ''' BaseXml.
    ''' </summary>
    Public ReadOnly Property Xml As String
        Get
            Xml = MyBase.Xml.ToString
        End Get
    End Property

    Friend ReadOnly Property BaseXml As XElement
        Get
            BaseXml = MyBase.Xml()
        End Get
    End Property

    ''' <summary>
    ''' This and the following flag properties return "1" for True and the empty string for False,
    ''' never "0".
    ''' </summary>
    Public ReadOnly Property HasAutoTrim As String
        Get
            HasAutoTrim = If(MyBase.HasAutoTrim, "1", "")
        End Get
    End Property

    Public ReadOnly Property HasExtroOffset As String
        Get
            HasExtroOffset = If(MyBase.HasExtroOffset, "1", "")
        End Get
    End Property

    Public ReadOnly Property HasFadeOut As String
        Get
            HasFadeOut = If(MyBase.HasFadeOut, "1", "")
        End Get
    End Property

    Public ReadOnly Property HasLength As String
        Get
            HasLength = If(MyBase.HasLength, "1", "")
        End Get
    End Property

    Public ReadOnly Property HasNotes As String
        Get
            HasNotes = If(MyBase.HasNotes, "1", "")
        End Get
    End Property

    Public ReadOnly Property HasPlayed As String
        Get
            HasPlayed = If(MyBase.HasPlayed, "1", "")
        End Get
    End Property

    Public ReadOnly Property IsDroppable As String
        Get
            IsDroppable = If(MyBase.IsDroppable, "1", "")
        End Get
    End Property

    Public ReadOnly Property IsEditableByRemoteUser As String
        Get
            IsEditableByRemoteUser = If(MyBase.IsEditableByRemoteUser, "1", "")
        End Get
    End Property

    Public ReadOnly Property IsLocked As String
        Get
            IsLocked = If(MyBase.IsLocked, "1", "")
        End Get
    End Property

    Public ReadOnly Property IsTrimmable As String
        Get
            IsTrimmable = If(MyBase.IsTrimmable, "1", "")
        End Get
    End Property

    Public ReadOnly Property SaveNeeded As String
        Get
            SaveNeeded = If(MyBase.SaveNeeded, "1", "")
        End Get
    End Property

    Public ReadOnly Property PlayedDateTime As String
        Get
            ' DateTime.MinValue is treated as "never played" and yields "".
            PlayedDateTime = If(MyBase.PlayedDateTime > DateTime.MinValue, MyBase.PlayedDateTime.ToString, "")
        End Get
    End Property

    Public ReadOnly Property PlayedLocation As String
        Get
            ' A positive location is implicitly converted to its string form; zero or negative
            ' yields "".
            PlayedLocation = If(MyBase.PlayedLocation > 0, MyBase.PlayedLocation, "")
        End Get
    End Property

    Public ReadOnly Property NowPlayingDescription As String
        Get
            ' Example: title "Song" with artists "A" and "B" gives "Song by A, B"; with no named
            ' artists only the title is returned.
            NowPlayingDescription = MyBase.ItemTitle
            If Not String.IsNullOrWhiteSpace(ArtistNames) Then
                NowPlayingDescription &= " by " & ArtistNames
            End If
        End Get
    End Property


    Public ReadOnly Property ArtistNames As String
        Get
            If MyBase.Artists IsNot Nothing AndAlso MyBase.Artists.Any() Then
                ' Blank artist names are dropped before joining, so names "A", "" and "B" give "A,
                ' B"; a missing or empty list falls through to "".
                ArtistNames = Join((From a In MyBase.Artists Where Not String.IsNullOrWhiteSpace(a.ArtistName) Select a.ArtistName).ToArray, ", ")
                Exit Property
            End If
            ArtistNames = ""
        End Get
    End Property

    ''' <summary>
    ''' Default indexer using a 1-based index: index 1 reads Artists(0); zero, negative or
    ''' past-the-end indexes give "".
    ''' </summary>
    Default Public ReadOnly Property [ArtistName](<[In]> index As Integer) As String
        Get
            If index > 0 AndAlso index <= MyBase.Artists.Count Then
                Return MyBase.Artists.Item(index - 1).ArtistName
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property ReferenceDateTime As String
        Get
            ' The literal is midnight on the first day of year 1, the same value as
            ' DateTime.MinValue, so an unset reference time gives "".
            If MyBase.ReferenceDateTimeUtc = #12:00:00 AM# Then
                Return ""
            End If
            ' The local time is implicitly converted to a String by the property's return type.
            Return MyBase.ReferenceDateTimeUtc.ToLocalTime
        End Get
    End Property

    Public ReadOnly Property ItemTitleNumber As Integer
        Get
            ItemTitleNumber = MyBase.ItemTitleId
        End Get
    End Property

    ''' <summary>
    ''' Same 1-based indexing as ArtistName, returning the artist id as a string.
    ''' </summary>
    Public ReadOnly Property [ArtistNumber](<[In]> index As Integer) As String
        Get
            If index > 0 AndAlso index <= MyBase.Artists.Count Then
                Return MyBase.Artists.Item(index - 1).ArtistId
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property [ChainTypeDescription](<[In]> Optional descriptionType As ItemDescriptionTypeEnum = 1) As String
        Get
            Return MyBase.ChainTypeDescription(descriptionType)
        End Get
    End Property

    Public ReadOnly Property ItemTypeDescription As String
        Get
            ' Forwards with argument 0, converted to ItemDescriptionTypeEnum; the indexed overload
            ' below lets callers choose the type.
            ItemTypeDescription = MyBase.ItemTypeDescription(0)
        End Get
    End Property

    Public ReadOnly Property [ItemTypeDescription](<[In]> index As ItemDescriptionTypeEnum) As String
        Get
            Return MyBase.ItemTypeDescription(index)
        End Get
    End Property

    Public ReadOnly Property MyrSchedulerReference As String
        Get
            MyrSchedulerReference = MyBase.MediaExternalReference
        End Get
    End Property

    Public ReadOnly Property ActualEndType As String
        Get
            ' Int on the enum gives its underlying number, so this is the numeric code while
            ' ActualEndTypeDescription gives the member name.
            ActualEndType = CStr(Int(MediaItem.Ending))
        End Get
    End Property

    Public ReadOnly Property [ActualEndTypeDescription](<[In]> index As Integer) As String
        Get
            [ActualEndTypeDescription] = MediaItem.Ending.ToString
        End Get
    End Property

    Public ReadOnly Property ScheduledEndType As String
        Get
            ' Numeric code of the base chain type; ChainType and ScheduledEndTypeDescription give
            ' its name.
            ScheduledEndType = CStr(Int(MyBase.ChainType))
        End Get
    End Property

    Public ReadOnly Property LastModifiedDateTime As String
        Get
            LastModifiedDateTime = If(MyBase.LastModifiedDateTime.Date > DateTime.MinValue, MyBase.LastModifiedDateTime.ToString, "")
        End Get
    End Property

    Public ReadOnly Property [ScheduledEndTypeDescription](<[In]> index As Integer) As String
        Get
            [ScheduledEndTypeDescription] = MyBase.ChainType.ToString
        End Get
    End Property

    Public ReadOnly Property ItemDate As String
        Get
            ' The UTC start is converted to local time before taking the date, so near midnight
            ' the local date can differ from the UTC date.
            ItemDate = MyBase.EstimatedStartDateTimeUtc.ToLocalTime.Date.ToString()
        End Get
    End Property

    ''' <summary>
    ''' The EstimatedStartDateTimeUtc property here is a String, so these two members are the way to
    ''' read and write the base DateTime.
    ''' </summary>
    Public Function GetBaseEstimatedStartDateTimeUtc() As DateTime
        GetBaseEstimatedStartDateTimeUtc = MyBase.EstimatedStartDateTimeUtc
    End Function

    Public Sub SetBaseEstimatedStartDateTimeUtc(startDateUtc As DateTime)
        MyBase.EstimatedStartDateTimeUtc = startDateUtc
    End Sub

    Public ReadOnly Property EstimatedStartDateTimeUtc As String
        Get
            ' The time of day goes through RoundUpToSecond and is added back to the date before
            ' formatting; no ToLocalTime is applied here.
            EstimatedStartDateTimeUtc = If(MyBase.EstimatedStartDateTimeUtc.Date > DateTime.MinValue, XmlConvert.ToString(MyBase.EstimatedStartDateTimeUtc.Date + RoundUpToSecond(MyBase.EstimatedStartDateTimeUtc.TimeOfDay), "o"), "")
        End Get
    End Property

    Public ReadOnly Property EstimatedStartDateTimeXml As String
        Get
            EstimatedStartDateTimeXml = ""
            If MyBase.EstimatedStartDateTimeUtc.Date > DateTime.MinValue Then
                ' ToLocalTime treats a value whose Kind is Unspecified as UTC; a value already of
                ' Local kind is returned unchanged.
                EstimatedStartDateTimeXml = XmlConvert.ToString((MyBase.EstimatedStartDateTimeUtc.Date + RoundUpToSecond(MyBase.EstimatedStartDateTimeUtc.TimeOfDay)).ToLocalTime(), "o")
            End If
        End Get
    End Property

    Public ReadOnly Property EstimatedEndDateTimeXml As String
        Get
            EstimatedEndDateTimeXml = ""
            If MyBase.EstimatedEndUtc.Date > DateTime.MinValue Then
                EstimatedEndDateTimeXml = XmlConvert.ToString((MyBase.EstimatedEndUtc.Date + RoundUpToSecond(MyBase.EstimatedEndUtc.TimeOfDay)).ToLocalTime(), "o")
            End If
        End Get
    End Property


    Public ReadOnly Property EstimatedStartDateTimeGmtXml As String
        Get
            EstimatedStartDateTimeGmtXml = ""
            If MyBase.EstimatedStartDateTimeUtc.Date > DateTime.MinValue Then
                ' Same string as EstimatedStartDateTimeUtc, built with an explicit empty default
                ' and If block.
                EstimatedStartDateTimeGmtXml = XmlConvert.ToString(MyBase.EstimatedStartDateTimeUtc.Date + RoundUpToSecond(MyBase.EstimatedStartDateTimeUtc.TimeOfDay), "o")
            End If
        End Get
    End Property

    Public ReadOnly Property EstimatedEndDateTimeGmtXml As String
        Get
            EstimatedEndDateTimeGmtXml = ""
            If MyBase.EstimatedEndUtc.Date > DateTime.MinValue Then
                EstimatedEndDateTimeGmtXml = XmlConvert.ToString(MyBase.EstimatedEndUtc.Date + RoundUpToSecond(MyBase.EstimatedEndUtc.TimeOfDay), "o")
            End If
        End Get
    End Property

    Public ReadOnly Property EstimatedEndUtc As String
        Get
            ' Ends with .Date, so only the date part of the adjusted end time is formatted, at
            ' midnight; EstimatedEndDateTimeUtc keeps the time.
            EstimatedEndUtc = If(MyBase.EstimatedEndUtc.Date > DateTime.MinValue, XmlConvert.ToString((MyBase.EstimatedEndUtc.Date + RoundUpToSecond(MyBase.EstimatedEndUtc.TimeOfDay)).Date, "o"), "")
        End Get
    End Property

    Public ReadOnly Property EstimatedEndDateTimeUtc As String
        Get
            EstimatedEndDateTimeUtc = If(MyBase.EstimatedEndUtc.Date > DateTime.MinValue, XmlConvert.ToString(MyBase.EstimatedEndUtc.Date + RoundUpToSecond(MyBase.EstimatedEndUtc.TimeOfDay), "o"), "")
        End Get
    End Property

    Public ReadOnly Property EstimatedLength As String
        Get
            ' Seconds with three decimals, e.g. 185.4 s gives "185.400"; the decimal separator
            ' follows the current culture.
            EstimatedLength = MyBase.EffectiveMainLength.TotalSeconds.ToString("F3")
        End Get
    End Property

    Public ReadOnly Property EstimatedLengthString As String
        Get
            ' TimeSpan.ToString of the adjusted length, e.g. "00:03:05"; ScheduledLength returns
            ' the same string.
            EstimatedLengthString = ModGeneral.RoundUpToSecond(MyBase.EffectiveMainLength).ToString
        End Get
    End Property

    Public ReadOnly Property EstimatedLengthMs As String
        Get
            EstimatedLengthMs = MyBase.EffectiveMainLength.TotalMilliseconds.ToString
        End Get
    End Property

    Public ReadOnly Property ScheduledLength As String
        Get
            ScheduledLength = ModGeneral.RoundUpToSecond(MyBase.EffectiveMainLength).ToString
        End Get
    End Property

    Public ReadOnly Property ScheduledLengthString As String
        Get
            ' Duration is the absolute value, so any nonzero length, even a negative one, is
            ' formatted; only a zero length gives "".
            ScheduledLengthString = If(MyBase.EffectiveMainLength.Duration > TimeSpan.Zero, ModGeneral.RoundUpToSecond(MyBase.EffectiveMainLength).ToString, "")
        End Get
    End Property

    Public ReadOnly Property ScheduledLengthMs As String
        Get
            ' The TotalMilliseconds Double is implicitly converted to a String by the return type.
            ScheduledLengthMs = If(MyBase.EffectiveMainLength.Duration > TimeSpan.Zero, ModGeneral.RoundUpToSecond(MyBase.EffectiveMainLength).TotalMilliseconds, "")
        End Get
    End Property

    Public ReadOnly Property ExtSchedulerReference As String
        Get
            ExtSchedulerReference = MyBase.ExtSchedulerReference
        End Get
    End Property

    Public ReadOnly Property AutoTrimMode As String
        Get
            AutoTrimMode = MyBase.AutoTrimMode.ToString
        End Get
    End Property

    Public ReadOnly Property ChainType As String
        Get
            ChainType = MyBase.ChainType.ToString
        End Get
    End Property

    Public ReadOnly Property InformationLevel As String
        Get
            InformationLevel = MyBase.InformationLevel
        End Get
    End Property

    Public ReadOnly Property CategoryName As String
        Get
            ' The shared check is fully qualified so that MediaItem resolves to the engine class
            ' and not to this class's MediaItem property; unlike most properties here, the
            ' fallback is Nothing rather than "".
            If MyriadMediaEngineCore6.MediaItem.GetIsItemTypeCategorisable(MyBase.ItemType) Then Return InformationString(2)
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property TypeName As String
        Get
            ' TypeName, GenderName and EraName share this check and read information strings 3, 4
            ' and 5.
            If MyriadMediaEngineCore6.MediaItem.GetItemTypeHasExtendedAttributes(MyBase.ItemType) Then Return InformationString(3)
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property GenderName As String
        Get
            If MyriadMediaEngineCore6.MediaItem.GetItemTypeHasExtendedAttributes(MyBase.ItemType) Then Return InformationString(4)
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property EraName As String
        Get
            If MyriadMediaEngineCore6.MediaItem.GetItemTypeHasExtendedAttributes(MyBase.ItemType) Then Return InformationString(5)
            Return Nothing
        End Get
    End Property

    Public Shared Function GetProperties() As List(Of PropertyInfo)
        ' Inherited public properties and the indexed ones such as ArtistName and ArtistNumber are
        ' included; reading an indexed one by reflection needs an index argument, so callers
        ' should check GetIndexParameters.
        Return GetType(OcpLogItem).GetProperties(BindingFlags.Public Or BindingFlags.Instance).Where(Function(p) p.CanRead).ToList()
    End Function

#End Region

End Class
End Namespace
