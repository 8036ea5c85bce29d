' Declares ConnectionSr as a SignalR hub whose client callbacks are typed by ICallbackSr, and
' lists the service contracts it implements: connection, session, station, schedule, log, media,
' news, tasks, voice tracks, security, playout management and others. The other partial parts of
' the class supply the members for these contracts. This part also declares a small private
' ReadValues structure that holds a base URL string.
Imports GaldeLio
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.LicenseRestrictions
Imports GaldeLio.MyriadDatabaseCore6.Schedule
Imports GaldeLio.MyriadDatabaseCore6.Schedule.Rules
Imports GaldeLio.MyriadDatabaseCore6.StationExports
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6.DbClasses_News.vwNewsEx
Imports GaldeLio.MyriadNewsDatabaseCore6.DbUtils_News
Imports GaldeLio.MyriadNewsModel6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Hubs
Imports Microsoft.Owin
Imports Newtonsoft.Json
Imports Owin
Imports ConnectionStateChangedEventArgs = GaldeLio.MyriadRemote6.Core.ConnectionStateChangedEventArgs

Partial Public Class ConnectionSr : Inherits Hub(Of ICallbackSr)
    Implements IConnectionSr
    Implements ISessionSr
    Implements IStationSr
    Implements IScheduleSr
    Implements ILogSr
    Implements IMediaSr
    Implements IDirectorySr
    Implements IOcpSr
    Implements IReportsSr
    Implements IAnalysisSr
    Implements ISecuritySr
    Implements IImporterGroupsSr
    Implements IPlayHistorySr
    Implements IVoiceTracksSr
    Implements Core.News.INewsSr
    Implements Core.MyriadTasks.ITasksSr
    Implements IFavouritesSr
    Implements ICredentialsSr
    Implements IDatabaseSr
    Implements INewsSr6
    Implements IPlayoutManager


    ''' <summary>
    ''' Private value type, so each assignment copies the stored base URL rather than sharing a
    ''' reference.
    ''' </summary>
    Private Structure ReadValues
        Dim baseUrl As String
    End Structure

End Class
