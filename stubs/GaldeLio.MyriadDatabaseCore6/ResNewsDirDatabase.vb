' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (Myriad database client, not served
' by any registry): what part 005's database and directory pieces ask of the database -- the actions
' logged to the database's history, the directory users' summary report, the importer groups'
' replacement tags (none defined here), the database's housekeeping and file statistics (SQL Server:
' not here) and the station information report.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadDatabase

        Private ReadOnly _History As New List(Of Directory6.EventItem)

        ''' <summary>The actions logged to the database's history.</summary>
        Public ReadOnly Property History As List(Of Directory6.EventItem)
            Get
                SyncLock _History
                    Return _History.ToList()
                End SyncLock
            End Get
        End Property

        Public Sub LogActionToHistory(area As SecurityLogging.AppAreaIdsEnum, eventId As Integer, notes As String, status As Directory6.DirectoryEventStatusEnum)
            SyncLock _History
                _History.Add(New Directory6.EventItem With {.ApplicationAreaId = area, .EventId = eventId, .Notes = notes, .Status = status, .ContactReference = If(CurrentUser?.Reference, 0)})
            End SyncLock
        End Sub

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Reports.Users

    ''' <summary>The directory's users summed up: how many there are, may log in, are disabled, and per security group.</summary>
    Public Class UsersSummaryReport

        Public Property DirectoryDatabase As Directory6.DirectoryDatabase
        Public Property SilentMode As Boolean

        Public Async Function CreateReportWorkAsync(items As List(Of ReportItem)) As Task
            If DirectoryDatabase Is Nothing Then Throw New InvalidOperationException("No directory database was given.")
            Dim contacts = Await DirectoryDatabase.ReadFilteredContactsAsync(New Directory6.FilterContactsParams, SilentMode)
            Dim groups = Await DirectoryDatabase.ReadSecurityGroupsAsync(SilentMode)
            items.Add(New ReportItem With {.Caption = "Contacts", .Value = contacts.Count.ToString()})
            items.Add(New ReportItem With {.Caption = "Users who may log in", .Value = contacts.Where(Function(c) c.AllowLogin).Count.ToString()})
            For Each g In groups
                Dim inGroup = 0
                For Each c In contacts
                    Dim contact = Await DirectoryDatabase.ReadContactAsync(c.Reference)
                    If contact IsNot Nothing AndAlso contact.SecurityGroup = g.Reference Then inGroup += 1
                Next
                items.Add(New ReportItem With {.Caption = g.Name, .Value = inGroup.ToString()})
            Next
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.ImporterGroups

    Partial Public Class GroupSettings

        ''' <summary>The tags a group's text settings may carry for replacement: none are defined here.</summary>
        Public Shared Function GetImporterGroupStringReplacements() As List(Of MyriadCore6.CoreClasses.HeaderWithReference)
            Return New List(Of MyriadCore6.CoreClasses.HeaderWithReference)
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadDatabase

        ''' <summary>The database's housekeeping runs on SQL Server, which cannot be reached here: it answers so.</summary>
        Public Function CheckAndRunHousekeepingAsync(force As Boolean, stationId As Integer?) As Task(Of BooleanResult)
            Return Task.FromResult(New BooleanResult(False, "SQL Server is not reachable: the database's housekeeping cannot run"))
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Reports.Database

    ''' <summary>The database's file sizes and growth, as SQL Server reports them: it cannot be reached here.</summary>
    Public Class DatabaseFileStatsReport
        Public Property StationDatabase As MyriadDatabase
        Public Property SilentMode As Boolean

        Public Function CreateReportWorkAsync(items As List(Of ReportItem), progress As ProgressClass, cancellation As Threading.CancellationToken?) As Task
            Throw New InvalidOperationException("SQL Server is not reachable: the database's file statistics cannot be read")
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Reports.Station

    ''' <summary>The database's stations: each one's id and name.</summary>
    Public Class StationInformationReport
        Public Property MyriadDatabase As MyriadDatabase
        Public Property SilentMode As Boolean

        Public Function CreateReportWorkAsync(items As List(Of ReportItem), progress As ProgressClass, cancellation As Threading.CancellationToken?) As Task
            If MyriadDatabase Is Nothing Then Throw New InvalidOperationException("No database was given.")
            For Each info In MyriadDatabase.Stations.Values.OrderBy(Function(s) s.StationId)
                items.Add(New ReportItem With {.Caption = $"Station {info.StationId}", .Value = info.StationName})
            Next
            Return Task.CompletedTask
        End Function
    End Class

End Namespace
