' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' playout database types that the status monitor (part 007) reads back from the programs' Web
' APIs (queue modes, on-air status, the current log item, scheduled task records). Plain data; a
' log item's subtitle that nothing set reads as its artists' names.
Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class DbCoreShared

        Public Enum QaeModeEnum
            Unknown
            Auto
            Standby
            Inactive
            PreRecordedMusic
        End Enum

    End Class

    Partial Public Class OnAirControl

        ''' <summary>Whether this location holds the station's on-air control.</summary>
        Public Enum StatusEnum
            [Error]
            NotController
            Controller
        End Enum

    End Class

    ''' <summary>An item of a station's log (playlist).</summary>
    Partial Public Class LogItem

        Public Property ItemTitle As String
        Private _ItemSubTitle As String
        ''' <summary>The item's subtitle; unset, the names of its artists.</summary>
        Public Property ItemSubTitle As String
            Get
                Return If(_ItemSubTitle, String.Join(", ", Artists.Where(Function(a) Not String.IsNullOrWhiteSpace(a.ArtistName)).Select(Function(a) a.ArtistName)))
            End Get
            Set(value As String)
                _ItemSubTitle = value
            End Set
        End Property
        Public Property MediaItem As MyriadMediaEngineCore6.MediaItem

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.MyriadTasks

    ''' <summary>A scheduled Myriad task, as the management service lists it.</summary>
    Partial Public Class MyriadTaskInfo

        Public Property Reference As Integer

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.My.Resources

    ''' <summary>The library's own texts; each value is the plain words of its name.</summary>
    Partial Public Class DatabaseResources

        Public Shared ReadOnly Property MustEnterComputerNameIPAddressForMyriadPlayoutText As String = "Must enter computer name IP address for Myriad playout"
        Public Shared ReadOnly Property MustEnterOpenAPIKeyToReadInfoFromRESText As String = "Must enter open API key to read info from RES"

    End Class

End Namespace
