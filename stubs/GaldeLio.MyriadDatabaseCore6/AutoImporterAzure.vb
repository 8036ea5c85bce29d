' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' Azure cloud-station and service-bus members that part 004 (the auto-importer) uses. Azure cannot
' be reached from here: a station key is taken, but connecting fails with that reason, no secret
' reads back, and the service-bus client keeps what it is asked to send and receives nothing.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.ServiceMessaging

Namespace GaldeLio.MyriadDatabaseCore6.AzureMethods

    Partial Public Class AzureStorage

        ''' <summary>The cloud settings of the station; empty, since nothing has been read from Azure.</summary>
        Partial Public Class AzureSettings

            Partial Public Class DatabasesLocationSettingsClass
                Public Property databaseName As String = ""
            End Class

            Public Property CultureCode As String = ""
            Public Property SharedSettings As SharedSettings
            Public Property DatabasesLocationSettings As New DatabasesLocationSettingsClass
            Public Property AutoImporterSettings As String = ""
            Public Property ServiceBusEndPoint As String = ""

        End Class

        Public Shared ReadOnly Property StationKey As String = ""
        Public Shared ReadOnly Property StationName As String = ""
        Public Shared ReadOnly Property CurrentSettings As New AzureSettings

        ''' <summary>Takes the station key given on the command line; True when there is one.</summary>
        Public Shared Function SetStationKey(stationKey As String) As Boolean
            _StationKey = If(stationKey, "").Trim()
            Return _StationKey <> ""
        End Function

        ''' <summary>Connecting to Azure (Key Vault, then the station's settings) fails here: Azure cannot be reached.</summary>
        Public Shared Function ConnectToAzureAsync(readSettings As Boolean, profileName As String, tenantId As String, appId As String,
                                                   password As String, Optional silentMode As Boolean = True) As Task(Of BooleanResult)
            Return Task.FromResult(New BooleanResult(False, "Azure cannot be reached from this machine."))
        End Function

        ''' <summary>A secret of the station's vault: none, since nothing has been read from Azure.</summary>
        Public Shared Function ReadSecretAsync(secretName As String) As Task(Of StringResult)
            Return Task.FromResult(New StringResult(CStr(Nothing)))
        End Function

    End Class

    ''' <summary>The debug options a cloud station's program settings carry.</summary>
    Partial Public Class AzureAppSettingsBase

        Public Property DebugMode As DebugMode?
        Public Property DebugPath As String = ""
        Public Property LogToConsole As Boolean
        Public Property DebugAsynchronousWriteMode As Boolean

    End Class

    ''' <summary>
    ''' A service-bus client (topics and queues). No service bus can be reached here: creating the
    ''' client, adding topics and queues and sending succeed, sent messages are kept in memory, and
    ''' no message ever arrives.
    ''' </summary>
    Partial Public Class AzureMessagingProvider
        Implements IMessagingProvider, IDisposable

        Public Event NewQueueMessage(sender As AzureMessagingProvider, e As NewQueueMessageEventArgs)
        Public Event NewTopicMessage(sender As IMessagingProvider, e As NewTopicMessageEventArgs)

        Public ReadOnly Property EndPoint As String
        Public ReadOnly Property ConnectionName As String
        Public ReadOnly Property Topics As New List(Of TopicStructure)
        Public ReadOnly Property SendTopics As New List(Of TopicStructure)
        Public ReadOnly Property Queues As New List(Of QueueStructure)
        Public ReadOnly Property SentMessages As New List(Of Tuple(Of TopicStructure, ServiceMessageBase))

        Public Sub New(endPoint As String, connectionName As String)
            _EndPoint = endPoint
            _ConnectionName = connectionName
        End Sub

        Public Function CreateServiceClient() As BooleanResult
            Return New BooleanResult(True)
        End Function

        ''' <summary>Subscribes to the first topics and sends on the second.</summary>
        Public Function AddTopicAsync(subscribeTopics As List(Of TopicStructure), sendTopics As List(Of TopicStructure)) As Task(Of BooleanResult)
            If subscribeTopics IsNot Nothing Then Topics.AddRange(subscribeTopics)
            If sendTopics IsNot Nothing Then Me.SendTopics.AddRange(sendTopics)
            Return Task.FromResult(New BooleanResult(True))
        End Function

        Public Function AddQueueAsync(receiveQueues As List(Of QueueStructure), sendQueues As List(Of QueueStructure)) As Task(Of BooleanResult)
            If receiveQueues IsNot Nothing Then Queues.AddRange(receiveQueues)
            Return Task.FromResult(New BooleanResult(True))
        End Function

        Public Function SendTopicMessageAsync(topic As TopicStructure, message As ServiceMessageBase) As Task(Of Boolean) Implements IMessagingProvider.SendTopicMessageAsync
            SyncLock SentMessages
                SentMessages.Add(Tuple.Create(topic, message))
            End SyncLock
            Return Task.FromResult(True)
        End Function

        Public Function DisconnectAsync() As Task
            Return Task.CompletedTask
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Messaging

    ''' <summary>Tells the programs of a station which of its settings have changed.</summary>
    Partial Public Class SettingsChangedMessage
        Inherits ServiceMessageBase

        Public Enum SettingsTypeEnum
            AzureMessagingConfigurationChanged
            Directory
            DirectoryForcedReload
            DatabaseSettingsChanged
            StationSettingsChanged
            StationAttributesChanged
            AzureSettings
            DatabaseSettings
            Station
            StationAttribute
            OCP
            OcpOutputs
            ImporterGroup
            AzureMessaging
            DirectoryCache
            StationAttributes
            StationConnections
            StationSettings
            OCPStation
            All
            ConnectionSettings
            OcpStationSettings
            Output
            StationExportSettings
            Stations
            RemoteSharingRule
            Media
        End Enum

        Public Property SettingsType As SettingsTypeEnum
        ''' <summary>The station (or other item) whose settings changed, where there is one.</summary>
        Public Property SettingsReference As Integer

        Public Overrides Function ToString() As String
            Return $"{SettingsType} ({SettingsReference})"
        End Function

    End Class

    ''' <summary>Passes a media action (see MyriadMedia.ActionEvent) on to other programs.</summary>
    Partial Public Class MediaActionMessage
        Inherits ServiceMessageBase

        Public Property e As MyriadMedia.MyriadMediaActionEventArgs

    End Class

End Namespace
