' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the station
' log export settings part 005's hub offers (one blank settings class per export type) and the lists of
' the main-log and advert-log exports. Plain data; no export runs here.
Namespace GaldeLio.MyriadDatabaseCore6.StationExports

    Public Enum StationExportTypeEnum
        None = 0
        MyriadDatabase = 1
        MyriadMainLogFile = 2
        MyriadAdvertLogFile = 3
        EncoDAD = 4
        MAirList = 5
        WideOrbitApi = 6
        GenericTextStandard = 7
        GenericTextNaturalMusic = 8
        GenericTextMediaFieldsOnly = 9
        GenericTextCsv = 10
        GenericTextTsv = 11
        GenericTextPipe = 12
        NexGen = 13
        PlayItLive = 14
        PlayoutOneMusicLog = 15
        PlayoutOneTrafficLog = 16
        RcsZettaAsciiCon = 17
        StationPlaylist = 18
        Myriad = MyriadDatabase
        StationLogFile = MyriadMainLogFile
        MyriadAdvertsLogFile = MyriadAdvertLogFile
        MairListHttp = MAirList
        WideOrbit_AFR = WideOrbitApi
        GenericTextFile = GenericTextStandard
        GenericTextFileNaturalMusic = GenericTextNaturalMusic
        GenericTextFileMedia = GenericTextMediaFieldsOnly
        GenericTextFileCsv = GenericTextCsv
        GenericTextFileTsv = GenericTextTsv
        GenericTextFilePipe = GenericTextPipe
        PlayoutOneFiles = PlayoutOneMusicLog
        PlayoutOneTraffic = PlayoutOneTrafficLog
    End Enum

    ''' <summary>A station's settings for one log export.</summary>
    Public Interface IStationExportSettings
        ReadOnly Property ExportType As StationExportTypeEnum
        Property Enabled As Boolean
    End Interface

    ''' <summary>What every export's settings hold: its type and whether it runs.</summary>
    Public MustInherit Class StationExportSettingsBase
        Implements IStationExportSettings

        Public MustOverride ReadOnly Property ExportType As StationExportTypeEnum Implements IStationExportSettings.ExportType
        Public Property Enabled As Boolean Implements IStationExportSettings.Enabled
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.StationExports.Myriad

    Public Class MyriadDatabaseStationExportSettings
        Inherits StationExportSettingsBase
        Public Overrides ReadOnly Property ExportType As StationExportTypeEnum
            Get
                Return StationExportTypeEnum.MyriadDatabase
            End Get
        End Property
    End Class

    Public Class MyriadMainLogFileStationExportSettings
        Inherits StationExportSettingsBase
        Public Overrides ReadOnly Property ExportType As StationExportTypeEnum
            Get
                Return StationExportTypeEnum.MyriadMainLogFile
            End Get
        End Property
    End Class

    Public Class MyriadAdvertLogFileStationExportSettings
        Inherits StationExportSettingsBase
        Public Overrides ReadOnly Property ExportType As StationExportTypeEnum
            Get
                Return StationExportTypeEnum.MyriadAdvertLogFile
            End Get
        End Property
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.StationExports.EncoDAD

    Public Class EncoDADStationExportSettings
        Inherits StationExportSettingsBase
        Public Overrides ReadOnly Property ExportType As StationExportTypeEnum
            Get
                Return StationExportTypeEnum.EncoDAD
            End Get
        End Property
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.StationExports.mAirList

    Public Class mAirListPlaylistStationExportSettings
        Inherits StationExportSettingsBase
        Public Overrides ReadOnly Property ExportType As StationExportTypeEnum
            Get
                Return StationExportTypeEnum.MAirList
            End Get
        End Property
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.StationExports.WideOrbit

    Public Class WideOrbitAfrStationExportSettings
        Inherits StationExportSettingsBase
        Public Overrides ReadOnly Property ExportType As StationExportTypeEnum
            Get
                Return StationExportTypeEnum.WideOrbitApi
            End Get
        End Property
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.StationExports.GenericText

    Public Class GenericTextStationExportSettings
        Inherits StationExportSettingsBase
        Public Overrides ReadOnly Property ExportType As StationExportTypeEnum
            Get
                Return StationExportTypeEnum.GenericTextStandard
            End Get
        End Property
    End Class

    Public Class GenericTextNaturalMusicStationExportSettings
        Inherits StationExportSettingsBase
        Public Overrides ReadOnly Property ExportType As StationExportTypeEnum
            Get
                Return StationExportTypeEnum.GenericTextNaturalMusic
            End Get
        End Property
    End Class

    Public Class GenericTextMediaFieldOnlyStationExportSettings
        Inherits StationExportSettingsBase
        Public Overrides ReadOnly Property ExportType As StationExportTypeEnum
            Get
                Return StationExportTypeEnum.GenericTextMediaFieldsOnly
            End Get
        End Property
    End Class

    Public Class GenericTextCsvStationExportSettings
        Inherits StationExportSettingsBase
        Public Overrides ReadOnly Property ExportType As StationExportTypeEnum
            Get
                Return StationExportTypeEnum.GenericTextCsv
            End Get
        End Property
    End Class

    Public Class GenericTextTsvStationExportSettings
        Inherits StationExportSettingsBase
        Public Overrides ReadOnly Property ExportType As StationExportTypeEnum
            Get
                Return StationExportTypeEnum.GenericTextTsv
            End Get
        End Property
    End Class

    Public Class GenericTextPipeStationExportSettings
        Inherits StationExportSettingsBase
        Public Overrides ReadOnly Property ExportType As StationExportTypeEnum
            Get
                Return StationExportTypeEnum.GenericTextPipe
            End Get
        End Property
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.StationExports.Nexgen

    Public Class NexgenStationExportSettings
        Inherits StationExportSettingsBase
        Public Overrides ReadOnly Property ExportType As StationExportTypeEnum
            Get
                Return StationExportTypeEnum.NexGen
            End Get
        End Property
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.StationExports.PlayItLive

    Public Class PlayItLiveStationExportSettings
        Inherits StationExportSettingsBase
        Public Overrides ReadOnly Property ExportType As StationExportTypeEnum
            Get
                Return StationExportTypeEnum.PlayItLive
            End Get
        End Property
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.StationExports.PlayoutONE

    Public Class PlayoutONEStationExportSettings
        Inherits StationExportSettingsBase
        Public Overrides ReadOnly Property ExportType As StationExportTypeEnum
            Get
                Return StationExportTypeEnum.PlayoutOneMusicLog
            End Get
        End Property
    End Class

    Public Class PlayoutONETrafficStationExportSettings
        Inherits StationExportSettingsBase
        Public Overrides ReadOnly Property ExportType As StationExportTypeEnum
            Get
                Return StationExportTypeEnum.PlayoutOneTrafficLog
            End Get
        End Property
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.StationExports.Rcs

    Public Class RcsZettaAsciiConStationExportSettings
        Inherits StationExportSettingsBase
        Public Overrides ReadOnly Property ExportType As StationExportTypeEnum
            Get
                Return StationExportTypeEnum.RcsZettaAsciiCon
            End Get
        End Property
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.StationExports.StationPlaylist

    Public Class StationPlaylistStationExportSettings
        Inherits StationExportSettingsBase
        Public Overrides ReadOnly Property ExportType As StationExportTypeEnum
            Get
                Return StationExportTypeEnum.StationPlaylist
            End Get
        End Property
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class DbCoreShared

        ''' <summary>Blank settings of each export that writes a station's main log.</summary>
        Public Shared Function GetAvailableMainLogStationExports() As List(Of StationExports.IStationExportSettings)
            Return New List(Of StationExports.IStationExportSettings) From {
                New StationExports.Myriad.MyriadMainLogFileStationExportSettings,
                New StationExports.EncoDAD.EncoDADStationExportSettings,
                New StationExports.mAirList.mAirListPlaylistStationExportSettings,
                New StationExports.GenericText.GenericTextStationExportSettings,
                New StationExports.GenericText.GenericTextNaturalMusicStationExportSettings,
                New StationExports.GenericText.GenericTextMediaFieldOnlyStationExportSettings,
                New StationExports.GenericText.GenericTextCsvStationExportSettings,
                New StationExports.GenericText.GenericTextTsvStationExportSettings,
                New StationExports.GenericText.GenericTextPipeStationExportSettings,
                New StationExports.Nexgen.NexgenStationExportSettings,
                New StationExports.PlayItLive.PlayItLiveStationExportSettings,
                New StationExports.PlayoutONE.PlayoutONEStationExportSettings,
                New StationExports.Rcs.RcsZettaAsciiConStationExportSettings,
                New StationExports.StationPlaylist.StationPlaylistStationExportSettings}
        End Function

        ''' <summary>Blank settings of each export that writes a station's advert log.</summary>
        Public Shared Function GetAvailableAdvertLogStationExports() As List(Of StationExports.IStationExportSettings)
            Return New List(Of StationExports.IStationExportSettings) From {
                New StationExports.Myriad.MyriadAdvertLogFileStationExportSettings,
                New StationExports.WideOrbit.WideOrbitAfrStationExportSettings,
                New StationExports.PlayoutONE.PlayoutONETrafficStationExportSettings}
        End Function

    End Class

End Namespace
