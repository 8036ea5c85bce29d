Imports GaldeLio.MyriadCore6
Imports Newtonsoft.Json

Namespace Outputs

    ''' <summary>
    ''' Base class for all messages sent to the Messaging Adapter
    ''' </summary>
    Public MustInherit Class DABIfyMessageBase

        ''' <summary>
        ''' The actual message type of this message, to be defined in the derived class
        ''' </summary>
        <JsonProperty("type")>
        <JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
        Public MustOverride ReadOnly Property MessageType As DABIfyMessageTypeEnum


        ''' <summary>
        ''' The station Id (may not be set by the source system, so will be set by the base class)
        ''' </summary>
        <JsonProperty("stationId")>
        Public Property StationId As String

        ''' <summary>
        ''' Serialized through StringEnumConverter, so the member name is the "type" text on the
        ''' wire; renaming a member changes the messages sent.
        ''' </summary>
        Public Enum DABIfyMessageTypeEnum
            ''' <summary>
            ''' Zero is the default for this enum, so a value that was never set reads as Unknown.
            ''' </summary>
            Unknown = 0
            ItemStarted = 1
            FutureBreakInfo = 2
            Heartbeat = 99
        End Enum

    End Class

    ''' <summary>
    ''' Represents a message indicating that an item has started playing
    ''' </summary>
    Public Class DABIfyItemStartedMessage
        Inherits DABIfyMessageBase

        ''' <summary>
        ''' Fixed for this class and has no setter, so every item-started message carries
        ''' ItemStarted and deserializing a payload cannot change it.
        ''' </summary>
        Public Overrides ReadOnly Property MessageType As DABIfyMessageTypeEnum = DABIfyMessageTypeEnum.ItemStarted

        ''' <summary>
        ''' Integer with no default given, so this is 0 whenever the sender does not assign a
        ''' reference.
        ''' </summary>
        <JsonProperty("itemReference")>
        Public Property ItemReference As Integer

        ''' <summary>
        ''' The type of this item
        ''' </summary>
        <JsonProperty("itemType")>
        <JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
        Public Property ItemType As MyriadItemTypes

        ''' <summary>
        ''' The title of this item
        ''' </summary>
        <JsonProperty("title")>
        Public Property ItemTitle As String


        ''' <summary>
        ''' The artists for this item, if the itemtype is stereo (otherwise blank or null)
        ''' </summary>
        <JsonProperty("artists")>
        Public Property Artists As String

        ''' <summary>
        ''' The duration of this item
        ''' </summary>
        <JsonProperty("duration")>
        Public Property ItemDuration As Double

        ''' <summary>
        ''' The date/time that this item started - must be UTC!
        ''' </summary>
        <JsonProperty("startedAtUtc")>
        Public Property StartedAtUtc As Date

    End Class

    ''' <summary>
    ''' Represents information about upcoming breaks
    ''' </summary>
    Public Class DABifyFutureBreakInfoMessage
        Inherits DABIfyMessageBase

        ''' <summary>
        ''' Fixed for this class and has no setter, so the "type" field always identifies the
        ''' message as break information, whatever a deserialized payload says.
        ''' </summary>
        Public Overrides ReadOnly Property MessageType As DABIfyMessageTypeEnum = DABIfyMessageTypeEnum.FutureBreakInfo

        ''' <summary>
        ''' Contains information about each upcoming break.
        ''' </summary>
        <JsonProperty("breaks")>
        Public Property Breaks As New List(Of BreakInfo)

        ''' <summary>
        ''' Represents basic information about an item
        ''' </summary>
        Public Class BreakItemInfo

            ''' <summary>
            ''' The item reference
            ''' </summary>
            <JsonProperty("itemReference")>
            Public Property ItemReference As Integer


            ''' <summary>
            ''' Title of the item
            ''' </summary>
            <JsonProperty("title")>
            Public Property ItemTitle As String

            ''' <summary>
            ''' Item estimated start time
            ''' </summary>
            <JsonProperty("estimatedStartUtc")>
            Public Property EstimatedStartUtc As Date

            ''' <summary>
            ''' Duration of this item - 0 for unknown
            ''' </summary>
            <JsonProperty("duration")>
            Public Property ItemDuration As Double
        End Class

        ''' <summary>
        ''' Represents basic information about a break
        ''' </summary>
        Public Class BreakInfo

            ''' <summary>
            ''' The estimated start time of this break (UTC)
            ''' </summary>
            <JsonProperty("estimatedBreakStartUtc")>
            Public Property EstimatedStartUtc As Date

            ''' <summary>
            ''' The list of items in this break
            ''' </summary>
            <JsonProperty("items")>
            Public Property Items As List(Of BreakItemInfo)


        End Class

    End Class


End Namespace
