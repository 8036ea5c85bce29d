' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): what part
' 005's log and schedule pieces of the remote edit hub read of a log's display items and give an hours'
' deletion. Plain data.
Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadLog

        ''' <summary>The hours to delete from a log, and who deletes them.</summary>
        Partial Public Class DeleteHoursParams
            Public Property StationId As Integer?
            Public Property FirstHourUtc As Date
            Public Property LastHourUtc As Date
            Public Property CurrentUser As MyriadUser
        End Class

    End Class

    Partial Public Interface ILog

        Partial Class ReadDisplayItemsResult
            ''' <summary>The items, as the hub's log pieces name them.</summary>
            Public ReadOnly Property LogItems As LogItems
                Get
                    Return Items
                End Get
            End Property
        End Class

    End Interface

End Namespace
