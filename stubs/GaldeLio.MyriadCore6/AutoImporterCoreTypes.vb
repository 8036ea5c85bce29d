' Stand-in for the maker's GaldeLio.MyriadCore6 library (not served by any registry): what part 004
' (the auto-importer) uses from it: the service base path its Web API is served under, the kinds
' of software a location registers as, its version answer and the service-bus message types.
' Plain data.
Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class LocationInfo

        Public Enum SoftwareTypeEnum
            Unknown = 0
            AutoImporter6 = 6
            AutoImporterApplication = AutoImporter6
            ManagementService = 8
            Playout = 9
            MyriadPlaybackAndScheduleServer = 10
            MyriadPlayoutApp = 11
            MyriadPlayoutQae = 12
            MyriadMediaEngine6Hardcore = 13
            MyriadMediaEngine6Classic = 14
            MyriadPlayoutFull = 15
            VercastPlayout6 = 16
            None = 0
            GaldeLioMyriadRemote6
            MyriadRes
            MyriadOnAir
            MyriadOCPServer
            [Default]
        End Enum

    End Class

End Namespace

Namespace GaldeLio.MyriadCore6.Connections

    Partial Public Class SharedFn

        ''' <summary>The path under http://host:9180/ that the auto-importer's Web API answers on.</summary>
        Public Const AutoImporterServiceBasePath As String = "BrMyriadAutoImporter/v6"

    End Class

End Namespace

Namespace GaldeLio.MyriadCore6.CoreClasses

    ''' <summary>A program's versions, as Application/GetVersion answers them.</summary>
    Partial Public Class ApplicationVersion

        ''' <summary>The assembly version (parts set a Version or its text).</summary>
        Public Property AssemblyVersion As Object
        Public Property InformationVersion As String
        Public Property FileVersion As String

    End Class

End Namespace

Namespace GaldeLio.MyriadCore6.ServiceMessaging

    ''' <summary>The base of every message sent over the service bus.</summary>
    Partial Public Class ServiceMessageBase

        Public Property SentDateUtc As Date = Date.UtcNow
        Public Property SenderName As String = ""

    End Class

    ''' <summary>Asks the program that receives it to shut down.</summary>
    Partial Public Class ShutdownMessage
        Inherits ServiceMessageBase
    End Class

    ''' <summary>A service-bus topic (publish/subscribe channel) by name.</summary>
    Partial Public Class TopicStructure

        Public Enum TopicEnum
            MediaWatch
            Database
            SettingsChangedMessage
            SettingsChanged
            SystemErrorMessage
            DatabaseChanged
            LocationStationsChanged
            [Global]
            Station
            [System]
            All
            LogInvalidation
            Media
            MediaAction
            MyriadNews
            MyriadNewsTopic
            NewsDatabase
            NewsSourcesData
            PlayoutLogItemChange
            Settings
            MyriadRES5
            StationChanged
            StationExportSettings
            StationSettings
            WidgetMessaging
            SystemSettingsChanged
            MyriadModuleSettingsChanged
        End Enum

        Public Property Topic As TopicEnum

        Public Sub New()
        End Sub

        Public Sub New(topic As TopicEnum)
            Me.Topic = topic
        End Sub

    End Class

    ''' <summary>A service-bus queue by name.</summary>
    Partial Public Class QueueStructure

        Public Enum QueueEnum
            StopApplicationMessage
            UnitLocationChanged
            Internal
            LogAppend
            TrackreportUrl
            BackEndMessages
        End Enum

        Public Property Queue As QueueEnum

    End Class

    Partial Public Class NewQueueMessageEventArgs
        Inherits EventArgs

        Public Property Queue As QueueStructure
        Public Property Message As ServiceMessageBase

    End Class

    Partial Public Class NewTopicMessageEventArgs
        Inherits EventArgs

        Public Property Topic As TopicStructure
        Public Property Message As ServiceMessageBase
        ''' <summary>True when this program sent the message itself.</summary>
        Public Property IsFromSelf As Boolean

    End Class

    ''' <summary>A service-bus connection that raises received topic messages.</summary>
    Partial Public Interface IMessagingProvider

        Function SendTopicMessageAsync(topic As TopicStructure, message As ServiceMessageBase) As Task(Of Boolean)

    End Interface

End Namespace
