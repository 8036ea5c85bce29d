' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (Myriad database client, not served
' by any registry): the call shapes part 005's auto-schedule and schedule-element pieces of ConnectionSr use.
Imports GaldeLio.MyriadDatabaseCore6.Schedule

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class ScheduleStorage

        ''' <summary>The schedule elements of a type stored for the station, read for a directory session.</summary>
        Public Function ReadScheduleElementsAsync(elementType As Storage.ScheduleElementTypeEnum, stationId As Integer, includeDeletedItems As Boolean, directoryDatabase As Object, silentMode As Boolean) As Task(Of List(Of IScheduleElement))
            Return ReadScheduleElementsAsync(elementType, stationId, includeDeletedItems, CType(Nothing, Integer?), silentMode)
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Scheduling

    Partial Public Class ScheduleLogParams
        Partial Public Class StationExportsDisplayTask

            Public Sub New()
            End Sub

            ''' <summary>Whether the log is sent to this export: the same flag as IsSelected.</summary>
            Public Property IsActive As Boolean
                Get
                    Return IsSelected
                End Get
                Set(value As Boolean)
                    IsSelected = value
                End Set
            End Property

        End Class
    End Class

End Namespace
