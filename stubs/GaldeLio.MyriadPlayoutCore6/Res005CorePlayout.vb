' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (not served by any registry): the
' playout rules part 005's hub core asks (may a user edit a log item or hour) and the playout
' client's connection state. The rules answer from what is known here (a signed-in user, an open
' log); the client connects through ResStationPlayoutClient.vb.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports Microsoft.AspNet.SignalR.Client

Namespace GaldeLio.MyriadPlayoutCore6

    Partial Public Class PlayoutCoreShared

        Public Enum CanEditHourResultEnum
            Ok = 0
            CanEdit = Ok
            NoUser = 1
            HourInThePast = 2
            Editable = 0
            Success = 0
        End Enum

        ''' <summary>An hour may be edited by a signed-in user unless it has already ended.</summary>
        Public Shared Function CanEditHourResult(user As MyriadUser, databaseName As String, stationId As Integer, isOnAirController As Boolean, hourDateTimeUtc As Date, silentMode As Boolean) As CanEditHourResultEnum
            If user Is Nothing Then Return CanEditHourResultEnum.NoUser
            If hourDateTimeUtc.AddHours(1) <= Date.UtcNow Then Return CanEditHourResultEnum.HourInThePast
            Return CanEditHourResultEnum.Ok
        End Function

        ''' <summary>An item may be edited by a signed-in user.</summary>
        Public Shared Function IsLogItemEditable(item As LogItem, user As MyriadUser, databaseName As String, stationId As Integer, checkHour As Boolean, silentMode As Boolean) As Boolean
            Return item IsNot Nothing AndAlso user IsNot Nothing
        End Function

        Public Shared Function IsLogItemEditable(item As LogItem, log As MyriadLog) As Boolean
            Return IsLogItemEditable(item, log?.MyriadDatabase?.CurrentUser, log?.MyriadDatabase?.DatabaseName, If(log Is Nothing, 0, log.StationId), True, True)
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Connections.SignalR

    Partial Public Class PlayoutManagerClient

        ''' <summary>The hub proxy of part 001's PlayoutManager once connected (Nothing until then).</summary>
        Public ReadOnly Property HubProxy As IHubProxy

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return HubProxy IsNot Nothing
            End Get
        End Property

        ''' <summary>Not connected: no favourites sets are read.</summary>
        Public Function FavouritesGetSetsListAsync(setsType As DbCoreShared.FavouritesTypeEnum) As Task(Of FavouritesSetList)
            Return Task.FromResult(Of FavouritesSetList)(Nothing)
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6

    Partial Public Class TimeAsWords

        Private Shared ReadOnly Numbers As String() = {"twelve", "one", "two", "three", "four", "five", "six", "seven", "eight", "nine", "ten", "eleven", "twelve",
            "thirteen", "fourteen", "fifteen", "sixteen", "seventeen", "eighteen", "nineteen", "twenty"}

        ''' <summary>The time of day as a presenter says it ("ten past two", "half past two", "quarter to three").</summary>
        Public Function GetTimeText(time As TimeSpan) As String
            Dim hour = time.Hours Mod 12
            Dim minute = time.Minutes
            If minute = 0 Then Return $"{Numbers(hour)} o'clock"
            If minute = 15 Then Return $"quarter past {Numbers(hour)}"
            If minute = 30 Then Return $"half past {Numbers(hour)}"
            If minute = 45 Then Return $"quarter to {Numbers((hour + 1) Mod 12)}"
            If minute < 30 Then Return $"{MinutesText(minute)} past {Numbers(hour)}"
            Return $"{MinutesText(60 - minute)} to {Numbers((hour + 1) Mod 12)}"
        End Function

        Private Shared Function MinutesText(minutes As Integer) As String
            Dim words = If(minutes <= 20, Numbers(minutes), "twenty-" & Numbers(minutes - 20))
            Return If(minutes Mod 5 = 0, words, words & If(minutes = 1, " minute", " minutes"))
        End Function

    End Class

End Namespace
