' Stand-in for the maker's GaldeLio.MyriadCore6 library (not served by any registry): a station's scheduling view of
' an item, as the remote edit hub (part 005) names it. Plain data.
Namespace GaldeLio.MyriadCore6

    ''' <summary>Whether a station may schedule an item, and on which days and hours.</summary>
    Public Class PerStationSchedulingInfo
        Public Property AllowedToSchedule As Boolean = True
        Public Property DayRestrictions As New List(Of DayHourRestrictionInfo)
    End Class

    ''' <summary>The hours of one day of the week on which an item may not be scheduled.</summary>
    Public Class DayHourRestrictionInfo
        Public Property DayOfWeek As DayOfWeek
        Public Property HourRestrictions As New List(Of Integer)

        ''' <summary>The restricted hours as a bit mask (bit n set: hour n restricted).</summary>
        Public Function GetDayHourRestrictionValue() As Integer
            Return HourRestrictions.Where(Function(h) h >= 0 AndAlso h < 24).Aggregate(0, Function(mask, h) mask Or (1 << h))
        End Function

        ''' <summary>Takes the restricted hours from a bit mask (bit n set: hour n restricted).</summary>
        Public Sub SetDayHourRestrictionValue(value As Integer)
            HourRestrictions = Enumerable.Range(0, 24).Where(Function(h) (value And (1 << h)) <> 0).ToList
        End Sub
    End Class

End Namespace

Namespace GaldeLio.MyriadCore6

    ''' <summary>Where a media item's files are (the parts name it as a MyriadCore6 type and import its kinds).</summary>
    Public Class DataLocations
        Public Enum LocationTypeEnum
            Local = 0
            Segment = 1
            Audio = 2
            Primary = 3
            Original = 4
            Undefined = -1
        End Enum
    End Class

    ''' <summary>How far a media file conversion has got.</summary>
    Public Enum ConversionStatusEnum
        Waiting = 0
        Converting = 1
        Complete = 2
        Failed = 3
        Idle = 4
        InProgress = 5
        Processing = 6
        Ready = 7
        Fail = 8
        Completed = 9
        Canceled_Error = 10
    End Enum

    Partial Public Class ConversionProgress
        Public Property GUID As Guid = Guid.NewGuid
        Public Property MediaId As Integer
        Public Property ErrorMessage As String = ""
        Public Property Elapsed As TimeSpan

        Public Sub SetError(message As String)
            ErrorMessage = If(message, "")
            If ErrorMessage > "" Then Status = ConversionStatusEnum.Failed
        End Sub

        Public Sub SetWatch(watch As Stopwatch)
            If watch IsNot Nothing Then Elapsed = watch.Elapsed
        End Sub

        ''' <summary>Records the item and the progress (0 to 100) reached.</summary>
        Public Sub Update(mediaId As Integer, progress As Integer)
            Me.MediaId = mediaId
            Me.Progress = progress
            Percent = progress
        End Sub

        Public Sub SetAsComplete()
            Progress = 100
            Percent = 100
            IsComplete = True
            If Status <> ConversionStatusEnum.Failed Then Status = ConversionStatusEnum.Complete
        End Sub
    End Class

End Namespace
