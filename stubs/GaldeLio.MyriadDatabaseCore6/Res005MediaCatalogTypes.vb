' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the media
' packet and future-move data that part 005's media catalog pieces (ConnectionSr-Media
' .ReadMediaPackets, .MediaPacketItems, .FutureMoveEdits) read and write. Plain data.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadDatabaseCore6.Packets

    ''' <summary>A media item in a packet, with how often it is to play and has played.</summary>
    Public Class MediaPacketItem
        Public Property Reference As Integer
        Public Property PacketReference As Integer
        Public Property MediaId As Integer
        Public Property PlayTarget As Integer
        Public Property PlayCount As Integer
    End Class

    ''' <summary>A packet with its items.</summary>
    Public Class MediaPacket
        Public Property Info As New MediaPacketInfo
        Public Property Items As New List(Of MediaPacketItem)
    End Class

    ''' <summary>A packet an item is in, with the item's place in it.</summary>
    Public Class ReadMediaPacketsForItemResult
        Public Property Packet As New MediaPacketInfo
        Public Property Item As New MediaPacketItem
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.FutureMoves

    ''' <summary>Where a planned move stands.</summary>
    Public Enum FutureMoveStatusEnum
        Pending = 0
        Completed = 1
        Failed = 2
        Cancelled = 3
    End Enum

End Namespace
