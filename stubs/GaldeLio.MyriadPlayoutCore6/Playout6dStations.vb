' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library, which no registry serves: the
' open-station record, view-tile and preferences types, and hardware line events that part 001
' (the playout engine daemon) uses. Plain data; no hardware server runs here, so no line event is
' ever raised.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadPlayoutCore6

    ''' <summary>A view tile (window) that belongs to one station.</summary>
    Public Interface IViewTileStation
        Inherits IViewTile
    End Interface

    ''' <summary>A view tile whose contents can be edited (files dropped on it imported).</summary>
    Public Interface IViewTileEditable
        Inherits IViewTile

        Class ImportFilesEventArgs
            Inherits EventArgs
            Public Property FileNames As New List(Of String)
        End Class

    End Interface

    ''' <summary>How a media library window lists and sorts its items.</summary>
    Public Class MediaLibraryTilePreferences
        Public Property SortColumn As String = ""
        Public Property SortAscending As Boolean = True
    End Class

    Public Class MediaLibrary

        ''' <summary>What a media library browse asks for.</summary>
        Public Class BrowseForLibraryItemParams
            Public Property Title As String = ""
            Public Property StationId As Integer
        End Class

    End Class

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Hardware

    ''' <summary>What a hardware line assignment does when its line changes.</summary>
    Public Class LineAssignmentBase
        Public Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum
        Public Property HasClearAction As Boolean
    End Class

    Partial Public Class HardwareManagerBase

        Public Enum LineAssignmentTypeEnum
            None = 0
            RecorderControl = 1
            MediaViewControl = 2
            MediaItemControl = 3
            PlayerControl = 4
            CommandProcessorControl = 5
            OtherControl = 6
            Onboard = 7
        End Enum

        ''' <summary>A line of a device other than a HardCore server (such as a command-processor input).</summary>
        Public Class OtherDeviceLineEventArgs
            Inherits EventArgs
            Public Property Assignment As LineAssignmentBase
            Public Property IsOn As Boolean
            Public Property SourceReference As String = ""
        End Class

        Partial Public Class LineAssignment
            Public Property Assignment As LineAssignmentBase
        End Class

        Public Event OtherDeviceLineEvent(sender As HardwareManagerBase, e As OtherDeviceLineEventArgs)

    End Class

    Partial Public Class HardwareManager

        Public Event LineEvent(sender As HardwareManager, lineAssignment As LineAssignment, ev As GaldeLio.HardCoreClient6.HardwareEvent)

    End Class

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6

    ''' <summary>A station this playout has open, and what serves it.</summary>
    Public Class ActiveStationInfo

        Public ReadOnly Property MyriadDatabase As MyriadDatabase
        Public ReadOnly Property StationInfo As StationInfo
        Public Property MediaEngine As MediaEngine
        Public ReadOnly Property HardwareManager As Hardware.HardwareManager
        Public ReadOnly Property DirectoryDatabase As GaldeLio.Directory6.DirectoryDatabase
        Public ReadOnly Property AppCallback As IAppCallback
        Public ReadOnly Property CurrentUser As MyriadUser

        ''' <summary>The application's web service host serving this station (a type of the application's own).</summary>
        Public Property WebServiceHost As Object

        Public Sub New(database As MyriadDatabase, station As StationInfo, mediaEngine As MediaEngine, hardwareManager As Hardware.HardwareManager,
                       directoryDatabase As GaldeLio.Directory6.DirectoryDatabase, appCallback As IAppCallback, silentMode As Boolean)
            _MyriadDatabase = database
            _StationInfo = station
            Me.MediaEngine = mediaEngine
            _HardwareManager = hardwareManager
            _DirectoryDatabase = directoryDatabase
            _AppCallback = appCallback
        End Sub

        Public Sub SetCurrentUser(user As MyriadUser)
            _CurrentUser = user
        End Sub

    End Class

End Namespace
