' Stand-in for the maker's GaldeLio.MyriadCoreGrpc6 library (gRPC contracts between a playout and
' its media engine), which no registry serves: the media engine's callback service that part 001
' (the playout engine daemon) hosts, and its messages. Plain data; the service definition binds each
' call with JSON marshallers (the maker's generated protobuf code is not here).
Imports Grpc.Core
Imports Newtonsoft.Json

Namespace GaldeLio.MyriadCoreGrpc6

    Public Class GBooleanResult
        Public Property Result As Boolean
        Public Property ExceptionMessage As String = ""
        Public Property ExceptionTypeName As String = ""
    End Class

    Public Class GVoidResult
        Public Property ExceptionMessage As String = ""
        Public Property ExceptionTypeName As String = ""
    End Class

    Public Class HandledResult
        Public Property Handled As Boolean
        Public Property ExceptionMessage As String = ""
        Public Property ExceptionTypeName As String = ""
    End Class

    Public Class GetVersionResponse
        Public Property AssemblyVersion As String = ""
        Public Property InformationVersion As String = ""
        Public Property FileVersion As String = ""
    End Class

    Public Class NoArgs
    End Class

    Public Class ItemChangedRequest
        Public Property PlayerReference As Integer
        Public Property MediaItemJson As String = ""
    End Class

    Public Class ItemCuedRequest
        Public Property PlayerReference As Integer
        Public Property InfoJson As String = ""
    End Class

    Public Class ActionRequest
        Public Property PlayerReference As Integer
        Public Property PlayerEventArgsJson As String = ""
    End Class

    Public Class VolumeRequest
        Public Property PlayerReference As Integer
        Public Property NewVolume As Single
    End Class

    Public Class PositionLevelsChangedRequest
        Public Property PlayerReference As Integer
        Public Property PositionLevelsJson As String = ""
    End Class

    Public Class PositionNotificationRequest
        Public Property PlayerReference As Integer
        Public Property PositionNotificationJson As String = ""
    End Class

    Public Class FallbackListStateChangedRequest
        Public Property IsRunning As Boolean
    End Class

    Public Class SettingsChangedRequest
        Public Property SettingsJson As String = ""
    End Class

    Public Class NewPlayLogsRequest
        Public Property NumberPlayLogs As Integer
    End Class

    ''' <summary>What a media engine reports about itself.</summary>
    Public Class GetApplicationInformationResult

        Public NotInheritable Class Types
            Public Enum EngineTypeEnum
                Unknown = 0
                WindowsHardcore = 1
                WindowsClassic = 2
            End Enum
        End Class

        Public Property EngineType As Types.EngineTypeEnum
        Public Property MachineName As String = ""

    End Class

    ''' <summary>The callback service a media engine calls on its playout.</summary>
    Public NotInheritable Class MediaEngineCallback

        Public Const ServiceName As String = "MyriadCoreGrpc.MediaEngineCallback"

        ''' <summary>The service's calls; each one the host does not override answers Unimplemented, as generated services do.</summary>
        Public MustInherit Class MediaEngineCallbackBase

            Public Overridable Function MediaItemChanged(request As ItemChangedRequest, context As ServerCallContext) As Task(Of GBooleanResult)
                Throw New RpcException(New Status(StatusCode.Unimplemented, ""))
            End Function

            Public Overridable Function ItemCued(request As ItemCuedRequest, context As ServerCallContext) As Task(Of GBooleanResult)
                Throw New RpcException(New Status(StatusCode.Unimplemented, ""))
            End Function

            Public Overridable Function PreviewAction(request As ActionRequest, context As ServerCallContext) As Task(Of HandledResult)
                Throw New RpcException(New Status(StatusCode.Unimplemented, ""))
            End Function

            Public Overridable Function Action(request As ActionRequest, context As ServerCallContext) As Task(Of GBooleanResult)
                Throw New RpcException(New Status(StatusCode.Unimplemented, ""))
            End Function

            Public Overridable Function CurrentVolumeChanged(request As VolumeRequest, context As ServerCallContext) As Task(Of GBooleanResult)
                Throw New RpcException(New Status(StatusCode.Unimplemented, ""))
            End Function

            Public Overridable Function DefaultVolumeChanged(request As VolumeRequest, context As ServerCallContext) As Task(Of GBooleanResult)
                Throw New RpcException(New Status(StatusCode.Unimplemented, ""))
            End Function

            Public Overridable Function PositionLevelsChanged(request As PositionLevelsChangedRequest, context As ServerCallContext) As Task(Of GBooleanResult)
                Throw New RpcException(New Status(StatusCode.Unimplemented, ""))
            End Function

            Public Overridable Function PositionNotification(request As PositionNotificationRequest, context As ServerCallContext) As Task(Of GBooleanResult)
                Throw New RpcException(New Status(StatusCode.Unimplemented, ""))
            End Function

            Public Overridable Function GetCallbackApplicationVersion(request As NoArgs, context As ServerCallContext) As Task(Of GetVersionResponse)
                Throw New RpcException(New Status(StatusCode.Unimplemented, ""))
            End Function

            Public Overridable Function FallbackListStateChanged(request As FallbackListStateChangedRequest, context As ServerCallContext) As Task(Of GVoidResult)
                Throw New RpcException(New Status(StatusCode.Unimplemented, ""))
            End Function

            Public Overridable Function ServerTerminating(request As NoArgs, context As ServerCallContext) As Task(Of GVoidResult)
                Throw New RpcException(New Status(StatusCode.Unimplemented, ""))
            End Function

            Public Overridable Function SettingsChanged(request As SettingsChangedRequest, context As ServerCallContext) As Task(Of GVoidResult)
                Throw New RpcException(New Status(StatusCode.Unimplemented, ""))
            End Function

            Public Overridable Function NewPlayLogsAvailable(request As NewPlayLogsRequest, context As ServerCallContext) As Task(Of GVoidResult)
                Throw New RpcException(New Status(StatusCode.Unimplemented, ""))
            End Function

        End Class

        ''' <summary>
        ''' Each request and reply goes over the wire as UTF-8 JSON text from Newtonsoft.Json in
        ''' this stub, whereas protoc-generated Grpc.Core services marshal protobuf binary, so a
        ''' peer built on generated code would not read these messages.
        ''' </summary>
        Private Shared Function JsonMarshaller(Of T)() As Marshaller(Of T)
            Return Marshallers.Create(Function(value As T) Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(value)),
                                      Function(bytes As Byte()) JsonConvert.DeserializeObject(Of T)(Text.Encoding.UTF8.GetString(bytes)))
        End Function

        Private Shared Function UnaryMethod(Of TRequest As Class, TResponse As Class)(name As String) As Method(Of TRequest, TResponse)
            Return New Method(Of TRequest, TResponse)(MethodType.Unary, ServiceName, name, JsonMarshaller(Of TRequest)(), JsonMarshaller(Of TResponse)())
        End Function

        ''' <summary>The service definition a Grpc.Core server hosts.</summary>
        Public Shared Function BindService(serviceImpl As MediaEngineCallbackBase) As ServerServiceDefinition
            Return ServerServiceDefinition.CreateBuilder() _
                .AddMethod(UnaryMethod(Of ItemChangedRequest, GBooleanResult)("MediaItemChanged"), New UnaryServerMethod(Of ItemChangedRequest, GBooleanResult)(AddressOf serviceImpl.MediaItemChanged)) _
                .AddMethod(UnaryMethod(Of ItemCuedRequest, GBooleanResult)("ItemCued"), New UnaryServerMethod(Of ItemCuedRequest, GBooleanResult)(AddressOf serviceImpl.ItemCued)) _
                .AddMethod(UnaryMethod(Of ActionRequest, HandledResult)("PreviewAction"), New UnaryServerMethod(Of ActionRequest, HandledResult)(AddressOf serviceImpl.PreviewAction)) _
                .AddMethod(UnaryMethod(Of ActionRequest, GBooleanResult)("Action"), New UnaryServerMethod(Of ActionRequest, GBooleanResult)(AddressOf serviceImpl.Action)) _
                .AddMethod(UnaryMethod(Of VolumeRequest, GBooleanResult)("CurrentVolumeChanged"), New UnaryServerMethod(Of VolumeRequest, GBooleanResult)(AddressOf serviceImpl.CurrentVolumeChanged)) _
                .AddMethod(UnaryMethod(Of VolumeRequest, GBooleanResult)("DefaultVolumeChanged"), New UnaryServerMethod(Of VolumeRequest, GBooleanResult)(AddressOf serviceImpl.DefaultVolumeChanged)) _
                .AddMethod(UnaryMethod(Of PositionLevelsChangedRequest, GBooleanResult)("PositionLevelsChanged"), New UnaryServerMethod(Of PositionLevelsChangedRequest, GBooleanResult)(AddressOf serviceImpl.PositionLevelsChanged)) _
                .AddMethod(UnaryMethod(Of PositionNotificationRequest, GBooleanResult)("PositionNotification"), New UnaryServerMethod(Of PositionNotificationRequest, GBooleanResult)(AddressOf serviceImpl.PositionNotification)) _
                .AddMethod(UnaryMethod(Of NoArgs, GetVersionResponse)("GetCallbackApplicationVersion"), New UnaryServerMethod(Of NoArgs, GetVersionResponse)(AddressOf serviceImpl.GetCallbackApplicationVersion)) _
                .AddMethod(UnaryMethod(Of FallbackListStateChangedRequest, GVoidResult)("FallbackListStateChanged"), New UnaryServerMethod(Of FallbackListStateChangedRequest, GVoidResult)(AddressOf serviceImpl.FallbackListStateChanged)) _
                .AddMethod(UnaryMethod(Of NoArgs, GVoidResult)("ServerTerminating"), New UnaryServerMethod(Of NoArgs, GVoidResult)(AddressOf serviceImpl.ServerTerminating)) _
                .AddMethod(UnaryMethod(Of SettingsChangedRequest, GVoidResult)("SettingsChanged"), New UnaryServerMethod(Of SettingsChangedRequest, GVoidResult)(AddressOf serviceImpl.SettingsChanged)) _
                .AddMethod(UnaryMethod(Of NewPlayLogsRequest, GVoidResult)("NewPlayLogsAvailable"), New UnaryServerMethod(Of NewPlayLogsRequest, GVoidResult)(AddressOf serviceImpl.NewPlayLogsAvailable)) _
                .Build()
        End Function

    End Class

End Namespace
