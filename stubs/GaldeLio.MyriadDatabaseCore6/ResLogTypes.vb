' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): a
' station's playout log as the remote edit server (part 005) reads it and hears of its changes,
' and the smart-info and research engines it keeps per connection. There is no SQL Server here:
' a log holds what is written to it in memory and raises no change events of its own.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Interface ILog

        Enum ItemChangeTypeEnum
            Added
            Removed
            Moved
            Refreshed
        End Enum

        Class LogItemChangedEventArgs
            Inherits EventArgs
            Public Property ChangeType As ItemChangeTypeEnum
            Public Property Reference As Integer
        End Class

        Class LogHoursChangedEventArgs
            Inherits EventArgs
            ''' <summary>True when the change came in as a message from elsewhere.</summary>
            Public Property IsReceivedMessage As Boolean
        End Class

        Property StationId As Integer
        ReadOnly Property IsBulkChangeActive As Boolean

        ''' <summary>The item that starts a log hour.</summary>
        Class HourStartItem
            Public Property LogItem As LogItem
            Public Property CreatedDateTime As Date
            Public Property LastModifiedDateTime As Date
            Public Property HourStartDateTimeUtc As Date
            Public Property HourMode As DbCoreShared.QaeModeEnum
            Public Property ShowName As String = ""

            ''' <summary>The hour start as a log item of the hour (its item, or a new hour-start item with the show name).</summary>
            Public Function GetAsLogItem(Of T As {LogItem, New})() As T
                Dim item = TryCast(LogItem, T)
                If item IsNot Nothing Then Return item
                item = New T With {.ItemType = MyriadCore6.MyriadItemTypes.HourStart, .ItemTitle = ShowName,
                    .ItemSequence = New LogItemSequence(CLng(HourStartDateTimeUtc.ToString("yyyyMMddHH", Globalization.CultureInfo.InvariantCulture)), 0)}
                Return item
            End Function

            Public Shared Widening Operator CType(item As LogItem) As HourStartItem
                If item Is Nothing Then Return Nothing
                Return New HourStartItem With {.LogItem = item}
            End Operator
        End Class

    End Interface

    Public Enum LogItemAdditionalInfoEnum
        None = 0
        AllInfoRequested = -1
        All = AllInfoRequested
    End Enum

    Partial Public Class LogItemSequence
    End Class

    Partial Public Class LogItems
        Inherits List(Of LogItem)
    End Class

    Partial Public Class LogBulkChangeManager
        Public Enum BulkChangeManagerReasonEnum
            None
        End Enum
    End Class

    Partial Public Class MyriadLog
        Implements ILog

        Public Class HourStartTimesUpdatedEventArgs
            Inherits EventArgs
        End Class

        Public Event ItemChangedEvent(sender As ILog, e As ILog.LogItemChangedEventArgs)
        Public Event HoursChangedEvent(sender As ILog, e As ILog.LogHoursChangedEventArgs)
        Public Event HourStartTimesUpdated(sender As MyriadLog, e As HourStartTimesUpdatedEventArgs)

        Public Property StationId As Integer Implements ILog.StationId
        Public Property MyriadDatabase As MyriadDatabase
        ''' <summary>No bulk change is ever started on the stand-in log.</summary>
        Public ReadOnly Property IsBulkChangeActive As Boolean Implements ILog.IsBulkChangeActive

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.SmartInfo

    Partial Public Class SmartInfoEngine
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Namespace Traffic
        Partial Public Class TrafficReport
        End Class
    End Namespace

    Namespace Weather
        Partial Public Class WeatherReport
        End Class
    End Namespace

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Research

    Partial Public Class ResearchEngine
        Public Property MyriadDatabase As MyriadDatabase
        Public Property SmartInfoEngine As SmartInfo.SmartInfoEngine
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.SmartInfo

    Public Enum FactsTypeEnum
        None = 0
        Industry = 1
    End Enum

    Partial Public Class SmartInfoEngine

        ''' <summary>What to read about an item.</summary>
        Public Class ReadSmartInfoParams
            Public Property FactsType As FactsTypeEnum
            Public Property ArtistIndex As Integer
            Public Property SongfactsType As Integer
            Public Sub New()
            End Sub
            Public Sub New(factsType As FactsTypeEnum)
                Me.FactsType = factsType
            End Sub
        End Class

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>A log sequence found (or why none was).</summary>
    Public Class LogItemSequenceResult
        Inherits ObjectResult(Of LogItemSequence)

        Public Sub New(sequence As LogItemSequence)
            MyBase.New(sequence)
        End Sub

        Public Sub New(sequence As LogItemSequence, ex As Exception)
            MyBase.New(sequence, ex)
        End Sub

    End Class

    Partial Public Class MyriadLog

        ''' <summary>What to write for one log item.</summary>
        Public Class WriteItemParams
            Public Property Item As LogItem
            Public Sub New(item As LogItem)
                Me.Item = item
            End Sub
        End Class

    End Class


End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Schedule

    ''' <summary>A scheduling clock.</summary>
    Partial Public Class Clock
        Public Property Reference As Integer
        Public Property StationId As Integer
        Public Property Name As String = ""
    End Class

End Namespace
