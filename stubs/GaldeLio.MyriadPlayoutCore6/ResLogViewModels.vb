' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (not served by any registry): the media
' item view models part 005's schedule pieces of the remote edit hub read an item's scheduled-log
' history through. The history is SQL Server's, which is not here: a read finds no history lines and
' no rule results.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadPlayoutCore6

    Public Class MediaItemViewModel
        Public ReadOnly Property MediaItem As MyriadMediaEngineCore6.MediaItem
        Public ReadOnly Property IsEditable As Boolean
        Public Sub New(item As MyriadMediaEngineCore6.MediaItem, isEditable As Boolean)
            MediaItem = item
            Me.IsEditable = isEditable
        End Sub
    End Class

    Public Class MediaItemInfoViewModel

        Public ReadOnly Property Item As MediaItemViewModel
        Public ReadOnly Property StationId As Integer
        Public Property RulesResults As List(Of Object)
        Public Property ScheduledLogHistory As New List(Of Object)

        Public Sub New(item As MediaItemViewModel, stationId As Integer)
            Me.Item = item
            Me.StationId = stationId
        End Sub

        Public Function ReadScheduledLogHistoryAsync(database As Object, stationId As Integer, startDate As Date, endDate As Date, mediaId As Integer, artists As List(Of Integer), onlyGoodStatusItems As Boolean, progress As Object, silentMode As Boolean) As Task(Of Boolean)
            ScheduledLogHistory = New List(Of Object)
            Return Task.FromResult(True)
        End Function

        Public Function ReadScheduledLogHistoryAndWarningsAsync(database As Object, stationId As Integer, includeHistory As Boolean, includeWarnings As Boolean, testDate As Date, numberDays As Integer, onlyGoodStatusItems As Boolean, progress As Object, silentMode As Boolean) As Task(Of Boolean)
            ScheduledLogHistory = New List(Of Object)
            Return Task.FromResult(True)
        End Function

        Public Function ReadScheduledLogAttributeHistoryAsync(database As Object, stationId As Integer, startDate As Date, endDate As Date, itemType As MyriadCore6.MediaItemTypes, attributeType As MyriadMediaEngineCore6.AttributeTypeInfo.AttributesTypeEnum, attributeNumber As Integer, onlyGoodStatusItems As Boolean, progress As Object) As Task(Of BooleanResult)
            ScheduledLogHistory = New List(Of Object)
            Return Task.FromResult(New BooleanResult(True))
        End Function

    End Class

    Partial Public Class FavouritesSetListItem
        ''' <summary>The set's title as a list shows it.</summary>
        Public ReadOnly Property Description As String
            Get
                Return Title
            End Get
        End Property
    End Class

    Partial Public Class PlayoutCoreShared
        ''' <summary>Whether the connection holds the station's on-air control at the time (never, without a connected playout).</summary>
        Public Shared Function IsOnAirControllerCheck(dateUtc As Date, connection As Object) As Boolean
            Return False
        End Function
    End Class

End Namespace
