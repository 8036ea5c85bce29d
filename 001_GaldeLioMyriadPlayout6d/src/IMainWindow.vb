' Defines the contract for a main window: it exposes a host panel, sets itself up, and reacts to
' users logging in and out, while the derived interface adds station open and close events.
Imports GaldeLio.MyriadDatabaseCore6
Imports System.Windows.Controls

Public Interface IMainWindowBasic
    ReadOnly Property ContainingPanel As Panel
    Sub SetupWindow()

    Sub ProcessUserLogin(newUser As MyriadUser)
    Sub ProcessUserLoggingOut(loggingOutUser As MyriadUser)
    Sub ProcessUserLoggedOut()
End Interface
Public Interface IMainWindow
    Inherits IMainWindowBasic

    Sub ProcessStationOpened(station As ActiveStationInfo)
    Sub ProcessStationClosing(closingStation As ActiveStationInfo)
    ''' <summary>
    ''' Unlike the closing event, this one receives only the station's id.
    ''' </summary>
    Sub ProcessStationClosed(stationId As Integer)
End Interface
