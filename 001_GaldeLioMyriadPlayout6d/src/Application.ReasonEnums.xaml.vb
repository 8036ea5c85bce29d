' Declares three Friend enumerations on the partial Application class, each naming the possible
' causes of a logout, a login or a station close.
Imports System.ComponentModel



Imports System.Windows
Imports Microsoft.Practices.Prism.Mvvm

Imports GaldeLio.Common6

Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadCore6.Teams
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Playout.Queries
Imports GaldeLio.MyriadDatabaseCore6.Security
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections

Imports GaldeLio.MyriadPlayoutCore6.MultiStation

Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6

Partial Public Class Application : Inherits System.Windows.Application : Implements IAppCallback : Implements INotifyPropertyChanged

#Region "/// Async/Await"

    ''' <summary>
    ''' Members take default Integer values in declared order, so Shutdown is 0 and MainMenuLogout
    ''' is 1; reordering them changes any stored or compared numbers.
    ''' </summary>
    Friend Enum LogoutReasonEnum
        Shutdown
        MainMenuLogout
    End Enum
    ''' <summary>
    ''' Five login causes, numbered 0 through 4 by position.
    ''' </summary>
    Friend Enum LoginReasonEnum
        Startup
        PostLogout
        MainMenuLogin
        MainWindowButtonClick
        RemoveSvcCall
    End Enum

    ''' <summary>
    ''' Its Shutdown is a distinct member from LogoutReasonEnum.Shutdown; both equal 0 but belong to
    ''' different types.
    ''' </summary>
    Friend Enum CloseStationReasonEnum
        Shutdown
        MainMenuCloseStation
        Command
        ChangingStation
        UserLogout
        StationNotFound
    End Enum

#End Region

End Class
