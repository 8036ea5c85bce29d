' Defines JSON shapes for a media item's attributes and its per-station data.
' MediaItemAttributeInfo copies fields out of an engine ItemAttribute and writes them back through
' SetIntoAttribute. The two station classes pair a station id with an attribute list or with
' scheduling info. Null members are written to JSON unless a property opts out.
Imports System.Collections.Generic

<Newtonsoft.Json.JsonObject(ItemNullValueHandling:=Newtonsoft.Json.NullValueHandling.Include)>
Public Class MediaItemAttributeInfo

  <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
  Public Property Type As GaldeLio.MyriadMediaEngineCore6.AttributeTypeInfo.AttributesTypeEnum
  Public Property Index As Integer
  Public Property Number As Integer

  ''' <summary>
  ''' Left out of the JSON when null, overriding the class-level Include; neither copy method reads
  ''' or sets it.
  ''' </summary>
  <Newtonsoft.Json.JsonProperty(NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
  Public Property Description As String

  Public Property Level As Integer
  Public Property InPacket As Integer
  Public Property ThrowDepth As Integer
  Public Property ThrowCount As Integer

  ''' <summary>
  ''' Empty constructor so the JSON deserializer can create the object before filling properties.
  ''' </summary>
  Public Sub New()

  End Sub

  ''' <summary>
  ''' Type and Number need the SimpleItemAttribute cast, so any other ItemAttribute subtype throws
  ''' InvalidCastException.
  ''' </summary>
  Public Sub New(ByVal fromAttr As MyriadMediaEngineCore6.ItemAttribute)
    Me.Type = CType(fromAttr, MyriadMediaEngineCore6.SimpleItemAttribute).AttributeType
    Me.Index = fromAttr.AttributeIndex
    Me.Number = CType(fromAttr, MyriadMediaEngineCore6.SimpleItemAttribute).AttributeNumber
    Me.Level = fromAttr.AttributeLevel
    Me.InPacket = fromAttr.InPacket
    Me.ThrowDepth = fromAttr.ThrowDepth
    Me.ThrowCount = fromAttr.ThrowCount
  End Sub

  ''' <summary>
  ''' Mirrors the constructor field for field, with the same SimpleItemAttribute cast requirement.
  ''' </summary>
  Public Sub SetIntoAttribute(ByVal toAttr As MyriadMediaEngineCore6.ItemAttribute)
    CType(toAttr, MyriadMediaEngineCore6.SimpleItemAttribute).AttributeType = Me.Type
    toAttr.AttributeIndex = Me.Index
    CType(toAttr, MyriadMediaEngineCore6.SimpleItemAttribute).AttributeNumber = Me.Number
    toAttr.AttributeLevel = Me.Level
    toAttr.InPacket = Me.InPacket
    toAttr.ThrowDepth = Me.ThrowDepth
    toAttr.ThrowCount = Me.ThrowCount
  End Sub

End Class

<Newtonsoft.Json.JsonObject(ItemNullValueHandling:=Newtonsoft.Json.NullValueHandling.Include)>
Public Class MediaItemStationAttributesInfo
  Public Property StationId As Integer
  Public Property Attributes As List(Of MediaItemAttributeInfo)
End Class

<Newtonsoft.Json.JsonObject(ItemNullValueHandling:=Newtonsoft.Json.NullValueHandling.Include)>
Public Class MediaItemStationSchedulingInfo
  Public Property StationId As Integer
  Public Property Info As PerStationSchedulingInfo
End Class
