' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' unscheduler, the scheduled-log history view of a media item and the Google voice credentials file
' that part 005's schedule pieces of the remote edit hub (ConnectionSr) use. Unscheduling removes the
' range's hours from the station's log kept in memory; a media item's scheduled-log history needs SQL
' Server's history, which is not here, so it reads as none.
Imports System.IO
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadDatabaseCore6.Scheduling

    ''' <summary>Takes the scheduled items of a range of hours out of a station's log.</summary>
    Public Class UnScheduler

        Public ReadOnly Property MyriadDatabase As MyriadDatabase
        Public ReadOnly Property StationId As Integer
        Public ReadOnly Property User As MyriadUser

        Public Sub New(database As MyriadDatabase, stationId As Integer, user As MyriadUser)
            MyriadDatabase = database
            Me.StationId = stationId
            Me.User = user
        End Sub

        ''' <summary>Removes the items of the hours from the first to the last from the station's log.</summary>
        Public Async Function UnScheduleAsync(params As UnScheduleParams) As Task(Of UnScheduleResult)
            If params Is Nothing OrElse MyriadDatabase Is Nothing Then Return New UnScheduleResult(False, "No parameters were supplied")
            Dim log = MyriadDatabase.GetSharedPlayoutLog(StationId, True)
            Dim deleteParams As New MyriadLog.DeleteHoursParams With {.StationId = StationId, .FirstHourUtc = params.FirstHourUtc, .LastHourUtc = params.LastHourUtc, .CurrentUser = User}
            Dim removed = Await log.DeleteHoursAsync(deleteParams, MyriadLog.ImportLogReportingEnum.Silent, params.Progress)
            Return New UnScheduleResult(removed, If(removed, "", "No scheduled item was in the hours"))
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>The file a station's Google voice credentials are kept in (the data folder's, or the temporary folder's here).</summary>
    Public Class GoogleAiVoiceLinkGenerator

        Public ReadOnly Property MyriadDatabase As MyriadDatabase
        Public ReadOnly Property AttributesStationId As Integer
        Public ReadOnly Property Settings As Object

        Public Sub New(database As MyriadDatabase, attributesStationId As Integer, settings As Object)
            MyriadDatabase = database
            Me.AttributesStationId = attributesStationId
            Me.Settings = settings
        End Sub

        Public Function GetCredentialsFilename() As String
            Dim folder = Path.Combine(Path.GetTempPath(), "GoogleVoiceCredentials")
            Directory.CreateDirectory(folder)
            Return Path.Combine(folder, $"Station{AttributesStationId}.json")
        End Function

    End Class

End Namespace
