' Wraps a base media item and re-exposes its values, mostly as display-ready strings, for reading
' by property name. Each getter reads the base value through MyBase and applies a fallback: an
' empty string for missing values, "1" or "" for flags, or a related field when a text field is
' blank. These properties share names with base members and so hide them, which is why the base
' values are reached through MyBase while unhidden members such as Artists and Loops are reached
' through Me. A few Friend and method members keep the typed base values. GetProperties lists
' every readable public instance property through reflection.
Imports System.Reflection
Imports System.Xml.Linq

Namespace Formats
	Public Class OcpMediaItem
		Inherits MyriadMediaEngineCore6.MediaItem
		Public Sub New()
		End Sub

		Public Function SetXml(el As XElement) As Boolean
			' Forwards to the base overload with its second argument fixed to True, so callers of
			' this type cannot choose that argument.
			Return MyBase.SetXml(el, True)
		End Function

		Public ReadOnly Property Xml As String
			Get
				Return MyBase.Xml.ToString
			End Get
		End Property

		Public ReadOnly Property Xml(fieldContents As MyriadMediaEngineCore6.FieldContentsTypeEnum) As String
			Get
				Return MyBase.Xml(fieldContents).ToString
			End Get
		End Property

		Public ReadOnly Property ArtistName(index As Integer) As String
			Get
				' The index is 1-based. With three artists, index 1 reads Artists(0) and index 3
				' reads Artists(2), while 0 or 4 fall through to an empty string instead of
				' throwing.
				If index >= 1 AndAlso index <= Me.Artists.Count Then
					Return Me.Artists(index - 1).ArtistName
				End If
				Return ""
			End Get
		End Property

		Public ReadOnly Property DisplayAs As String
			Get
				' A blank or whitespace-only display text falls back to the item title, so "  "
				' yields the title.
				If String.IsNullOrWhiteSpace(MyBase.DisplayAs) Then Return MyBase.ItemTitle
				Return MyBase.DisplayAs
			End Get
		End Property

		Friend ReadOnly Property HasDisplayAs As Boolean
			Get
				' DisplayAs never shows whether it fell back, so this reports whether the base
				' display text is actually set.
				Return Not String.IsNullOrWhiteSpace(MyBase.DisplayAs)
			End Get
		End Property

		Public ReadOnly Property DisplayBy As String
			Get
				' A blank display-by value falls back to the combined artist names from the base
				' item.
				If String.IsNullOrWhiteSpace(MyBase.DisplayBy) Then Return MyBase.ArtistNames
				Return MyBase.DisplayBy
			End Get
		End Property


		Friend ReadOnly Property HasDisplayBy As Boolean
			Get
				Return Not String.IsNullOrWhiteSpace(MyBase.DisplayBy)
			End Get
		End Property

		Public ReadOnly Property LoopStart As String
			Get
				Dim tmr As String = ""
				If Me.Loops IsNot Nothing Then
					' Picks the loop with the smallest Start by ticks. A missing or empty loop
					' list leaves the empty string.
					Dim first = (From l In Me.Loops Order By l.Start.Ticks).FirstOrDefault
					If first IsNot Nothing Then
						tmr = first.Start.ToString
					End If
				End If
				Return tmr
			End Get
		End Property

		Public ReadOnly Property LoopEnd As String
			Get
				Dim tmr As String = ""
				If Me.Loops IsNot Nothing Then
					' Sorts the same Start values descending, so this gives the latest loop start.
					' With a single loop, LoopStart and LoopEnd return the same text.
					Dim last = (From l In Me.Loops Order By l.Start.Ticks Descending).FirstOrDefault
					If last IsNot Nothing Then
						tmr = last.Start.ToString
					End If
				End If
				Return tmr
			End Get
		End Property

		Public ReadOnly Property ImageLocations As String
			Get
				Dim loc = ""
				If MyBase.ImageLocations IsNot Nothing AndAlso MyBase.ImageLocations.Any Then
					' Joins all image locations with "|". Two locations "a.jpg" and "b.jpg" give
					' "a.jpg|b.jpg", and none gives "".
					loc = Join((From i In MyBase.ImageLocations Select i.Location).ToArray, "|")
				End If
				Return loc
			End Get
		End Property

		Public ReadOnly Property Guid As String
			Get
				Return MyBase.Guid.ToString
			End Get
		End Property

		Public ReadOnly Property ItemDescription As String
			Get
				Return MyBase.ItemDescription
			End Get
		End Property

		Public ReadOnly Property ItemDescription(index As Integer) As String
			Get
				Return MyBase.ItemDescription
			End Get
		End Property

		Public ReadOnly Property ItemTypeDescription As String
			Get
				Return MyBase.ItemTypeDescription()
			End Get
		End Property

		Public ReadOnly Property ItemTypeDescription(index As Integer) As String
			Get
				Return MyBase.ItemTypeDescription(index)
			End Get
		End Property

		Public ReadOnly Property LoopNumberLoops As String
			Get
				' The integer count becomes text through VB's implicit conversion.
				Return Me.Loops.Count
			End Get
		End Property

		Public ReadOnly Property LoopPlayToEnd As String
			Get
				' The Boolean converts implicitly, so the result is the text "False".
				Return False
			End Get
		End Property

		Public ReadOnly Property Extro As MyriadMediaEngineCore6.MediaTiming
			Get
				Return MyBase.Extro
			End Get
		End Property

		Public ReadOnly Property Year As String
			Get
				If MyBase.FirstReleaseYear.HasValue Then
					Return MyBase.FirstReleaseYear.Value
				End If
				Return ""
			End Get
		End Property

		Public ReadOnly Property ShouldHaveMediaLength As String
			Get
				' Flags here and in SavedInDatabase and HasNotes are encoded as "1" for true and
				' "" for false.
				If Not MyBase.ShouldHaveMediaLength Then Return ""
				Return "1"
			End Get
		End Property


		Public ReadOnly Property SavedInDatabase As String
			Get
				If Not MyBase.SavedInDatabase Then Return ""
				Return "1"
			End Get
		End Property


		''' <summary>
		''' Keeps the typed TimeSpan available inside the assembly, alongside the string forms
		''' below.
		''' </summary>
		Friend ReadOnly Property TotalLengthBaseValue As TimeSpan
			Get
				Return MyBase.TotalLength
			End Get
		End Property
		Public ReadOnly Property TotalLength As String
			Get
				' Whole seconds with three decimals in the current culture. A length of 3 minutes
				' 25.5 seconds gives "205.500".
				Return MyBase.TotalLength.TotalSeconds.ToString("F3")
			End Get
		End Property

		Public ReadOnly Property TotalLengthString As String
			Get
				' Default TimeSpan text, so the same length gives "00:03:25.5000000".
				Return MyBase.TotalLength.ToString()
			End Get
		End Property

		Public ReadOnly Property IngestCategoryName As String
			Get
				Return MyBase.IngestCategoryName
			End Get
		End Property
		Public ReadOnly Property HasNotes As String
			Get
				If Not MyBase.HasNotes Then Return ""
				Return "1"
			End Get
		End Property

		Public ReadOnly Property TotalLengthMs As String
			Get
				' Milliseconds with no fixed format, so 205.5 seconds gives "205500".
				Return MyBase.TotalLength.TotalMilliseconds.ToString
			End Get
		End Property

		Public ReadOnly Property ContentTypeNumber As String
			Get
				' Int returns the enum's numeric value, which is then converted to text.
				' ContentTypeInfo gives the enum name instead.
				Return Int(MyBase.ContentType)
			End Get
		End Property

		Public ReadOnly Property ContentTypeInfo As String
			Get
				Return MyBase.ContentType.ToString()
			End Get
		End Property

		Public ReadOnly Property CategoryNumber As Integer

			Get
				' Looks up the first category attribute with 0 as the station argument. The
				' indexed overload passes the caller's station id instead.
				Return MyBase.GetFirstAttribute(0, MyriadMediaEngineCore6.AttributeTypeInfo.AttributesTypeEnum.Category)
			End Get
		End Property

		Public ReadOnly Property CategoryNumber(stationId As Integer) As Integer
			Get
				Return MyBase.GetFirstAttribute(stationId, MyriadMediaEngineCore6.AttributeTypeInfo.AttributesTypeEnum.Category)
			End Get
		End Property

		Public ReadOnly Property EndType As String
			Get
				Return MyBase.Ending.ToString
			End Get
		End Property

		Public ReadOnly Property EndTypeDescription(index As Integer) As String
			Get
				Return MyBase.EndingDescription()
			End Get
		End Property

		Public ReadOnly Property ActualEndTypeDescription(index As Integer) As String
			Get
				Return MyBase.Ending.ToString
			End Get
		End Property

		Public ReadOnly Property TextColour As String
			Get
				Dim i As Integer
				' HelperWpf.ToArgb turns the colour into one integer, returned as decimal text.
				' TextColour and TextColor give identical results.
				i = HelperWpf.ToArgb(MyBase.TextColor)
				Return i.ToString()
			End Get
		End Property
		Public ReadOnly Property TextColor As String
			Get
				Dim i As Integer
				i = HelperWpf.ToArgb(MyBase.TextColor)
				Return i.ToString()
			End Get
		End Property

		Public ReadOnly Property BackColour As String
			Get
				Dim i As Integer
				i = HelperWpf.ToArgb(MyBase.BackColor)
				Return i.ToString()
			End Get
		End Property
		Public ReadOnly Property BackColor As String
			Get
				' Delegates to BackColour so both spellings share one conversion.
				Return BackColour()
			End Get
		End Property

		Public ReadOnly Property Url As String
			Get
				Return ""
			End Get
		End Property

		Public ReadOnly Property CustomField(index As Integer) As String
			Get
				' Keys that are not present give an empty string rather than a lookup on a missing
				' key.
				If MyBase.CustomFields.ContainsKey(index) Then Return MyBase.CustomFields(index)
				Return ""
			End Get
		End Property

		Public ReadOnly Property LastModifiedDate As String
			Get
				If MyBase.LastModifiedDateTime.HasValue Then
					' Only the date part is used, so ToOADate yields a whole number (an OLE
					' Automation date at midnight), as text.
					Return MyBase.LastModifiedDateTime.Value.Date.ToOADate.ToString
				End If
				Return ""
			End Get
		End Property
		Public ReadOnly Property LastModifiedTime As String
			Get
				If MyBase.LastModifiedDateTime.HasValue Then
					' Time of day is passed through ModGeneral.RoundUpToSecond and returned as
					' seconds since midnight, converted implicitly to text.
					Return ModGeneral.RoundUpToSecond(MyBase.LastModifiedDateTime.Value.TimeOfDay).TotalSeconds
				End If
				Return ""
			End Get
		End Property

		''' <summary>
		''' Gives the unrounded nullable value to code inside the assembly.
		''' </summary>
		Friend ReadOnly Property LastModifiedDateTimeBaseValue As Date?
			Get
				Return MyBase.LastModifiedDateTime
			End Get
		End Property

		Public ReadOnly Property LastModifiedDateTime As String
			Get
				If MyBase.LastModifiedDateTime.HasValue Then
					' Recombines the date part with the same rounded time used by
					' LastModifiedTime, so all three string forms agree. The Date is then
					' converted implicitly to text in the current culture.
					Return MyBase.LastModifiedDateTime.Value.Date.Add(ModGeneral.RoundUpToSecond(MyBase.LastModifiedDateTime.Value.TimeOfDay))
				End If
				Return ""
			End Get
		End Property
		''' <summary>
		''' Public typed access to the unrounded base value, for callers outside the assembly.
		''' </summary>
		Public Function GetBaseLastModifiedDateTime() As Date?
			Return MyBase.LastModifiedDateTime
		End Function
		Public ReadOnly Property OnlineStoreReference As String
			Get
				Return ""
			End Get
		End Property

		Public ReadOnly Property KillDate As String
			Get
				If MyBase.DeleteDateTime.HasValue Then
					' Formatted with the current culture's default date-time text.
					Return MyBase.DeleteDateTime.Value.ToString
				End If
				Return ""
			End Get
		End Property

		Public ReadOnly Property NumberPictures As String
			Get
				Return MyBase.ImageLocations.Count
			End Get
		End Property


		Public ReadOnly Property AudioFileExists As String
			Get
				' CheckContentExists runs before ContentExists is read, so this order must be kept
				' if the flag is to come from that check.
				MyBase.CheckContentExists()
				Return MyBase.ContentExists.ToString
			End Get
		End Property

		Public ReadOnly Property AudioFilename As String
			Get
				Return MyBase.MediaLocation
			End Get
		End Property

		Public ReadOnly Property AudioFileType As String
			Get
				' Gives the format type's numeric value, or "" when the item has no audio format.
				If MyBase.AudioFormat IsNot Nothing Then Return Int(MyBase.AudioFormat.FormatType)
				Return ""
			End Get
		End Property

		Public ReadOnly Property AudioFormat As Multimedia6.AudioFormat
			Get
				Return MyBase.AudioFormat
			End Get
		End Property

		Public ReadOnly Property LocalContentExists As String
			Get
				' Maps the three-way state to localised text. Any value other than No or Yes shows
				' the unknown text.
				Select Case MyBase.LocalContentExists
					Case MyriadCore6.ContentExistsEnum.No
						Return Localisation.My.Resources.GeneralResources.NoText
					Case MyriadCore6.ContentExistsEnum.Yes
						Return Localisation.My.Resources.GeneralResources.YesText
					Case Else
						Return Localisation.My.Resources.GeneralResources.UnknownText
				End Select
			End Get
		End Property

		Public ReadOnly Property ISRC As String
			Get
				Return MyBase.Copyright.ISRC
			End Get
		End Property

		Public ReadOnly Property ProductTitle As String
			Get
				If String.IsNullOrWhiteSpace(MyBase.Copyright.CopyrightTitle) Then Return MyBase.ItemTitle
				Return MyBase.Copyright.CopyrightTitle
			End Get
		End Property

		Public ReadOnly Property MusicTitle As String
			Get
				If String.IsNullOrWhiteSpace(MyBase.Copyright.CopyrightTitle) Then Return MyBase.ItemTitle
				Return MyBase.Copyright.CopyrightTitle
			End Get
		End Property

		Public ReadOnly Property RecordLabel As String
			Get
				Return MyBase.Copyright.RecordLabel
			End Get
		End Property
		Public ReadOnly Property RecordNumber As String
			Get
				Return MyBase.Copyright.RecordingNumber
			End Get
		End Property

		Public ReadOnly Property RecordingNumber As String
			Get
				Return MyBase.Copyright.RecordingNumber
			End Get
		End Property

		Public ReadOnly Property Composer As String
			Get
				Return MyBase.Copyright.Composer
			End Get
		End Property

		Public ReadOnly Property Performer As String
			Get
				If String.IsNullOrWhiteSpace(MyBase.Copyright.Performer) Then Return MyBase.ArtistNames
				Return MyBase.Copyright.Performer
			End Get
		End Property

		Public ReadOnly Property Publisher As String
			Get
				Return MyBase.Copyright.Publisher
			End Get
		End Property

		Public ReadOnly Property Promoter As String
			Get
				Return MyBase.Copyright.Promoter
			End Get
		End Property

		Public ReadOnly Property CopyrightCode As String
			Get
				Return MyBase.Copyright.ISRC
			End Get
		End Property

		Public ReadOnly Property CopyrightTotalDuration As String
			Get
				If MyBase.Copyright.HasTotalDurationOverride Then
					Return MyBase.Copyright.TotalDuration.TotalSeconds.ToString
				End If
				Return MyBase.TotalLength.TotalSeconds.ToString
			End Get
		End Property

		Public ReadOnly Property CopyrightMusicDuration As String
			Get
				If MyBase.Copyright.HasMusicDurationOverride Then
					Return MyBase.Copyright.MusicDuration.TotalSeconds.ToString
				End If
				Return MyBase.TotalLength.TotalSeconds.ToString
			End Get
		End Property

		Public ReadOnly Property CopyrightCustomField(index As Integer) As String
			Get
				Select Case index
					Case 1
						Return MyBase.Copyright.Custom1
					Case 2
						Return MyBase.Copyright.Custom2
					Case 3
						Return MyBase.Copyright.Custom3
					Case 4
						Return MyBase.Copyright.Custom4
					Case Else
						Return ""
				End Select
			End Get
		End Property

		Public ReadOnly Property PictureFilename() As String
			Get
				' Returns just the file name of the first image, dropping its directory.
				If MyBase.ImageLocations.Any Then Return IO.Path.GetFileName(MyBase.ImageLocations(0).Location)
				Return ""
			End Get
		End Property

		Public ReadOnly Property PictureBase64 As String
			Get
				Dim b64 As String = ""
				If MyBase.ImageLocations.Any Then
					' Builds a base64 string from the first image's medium thumbnail location on
					' each read. It stays empty when there are no images.
					b64 = MyriadDatabaseCore6.OCP.OcpShared.GetImageBase64(MyBase.ImageLocations(0).MediumThumbnailLocation)
				End If
				Return b64
			End Get
		End Property

		Public Shared Function GetProperties() As List(Of PropertyInfo)
			' The list also includes inherited public properties and the indexed ones above. Those
			' report index parameters through GetIndexParameters and need arguments when read.
			Return GetType(OcpMediaItem).GetProperties(BindingFlags.Instance Or BindingFlags.Public).Where(Function(p) p.CanRead).ToList
		End Function
	End Class
End Namespace
