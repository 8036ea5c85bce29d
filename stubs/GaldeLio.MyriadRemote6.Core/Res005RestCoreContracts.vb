' Stand-in for the maker's GaldeLio.MyriadRemote6.Core library (not served by any registry): the hub
' contract members part 005's ConnectionSr.PlayLogAndCopyrightReports and the play-history piece implement (the play log's
' display items, the copyright report and its formats), with the signatures they implement them with,
' and the copyright report's parameters. Declarations and plain data.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.PlayHistory

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IPlayHistorySr
        Function ReadPlayLogDisplayItems(params As IPlayLog.ReadDisplayItemsParams) As Task(Of ObjectResult(Of List(Of PlayLogItemViewModel)))
        Function ReadAvailableCopyrightReportFormats() As Task(Of ObjectResult(Of List(Of CopyrightReportFormat)))
        Function ReadCopyrightReport(params As IPlayLog.ReadDisplayItemsParams, reportFormat As CopyrightReportFormat) As Task(Of ObjectResult(Of List(Of CopyrightReportResultItem)))
        Function ReadCopyrightReportWithParams(params As IPlayHistorySr.ReadCopyrightReportParams) As Task(Of ObjectResult(Of List(Of CopyrightReportResultItem)))

        ''' <summary>Which plays a copyright report covers, its format, and whether each line carries its plays.</summary>
        Class ReadCopyrightReportParams
            Public Property PlayLogParams As IPlayLog.ReadDisplayItemsParams
            Public Property ReportFormat As CopyrightReportFormat
            Public Property ReturnPlayLogItems As Boolean
        End Class
    End Interface

End Namespace
