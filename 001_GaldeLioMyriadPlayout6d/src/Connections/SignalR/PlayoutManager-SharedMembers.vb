' The members of the playout manager contract IPlayoutManager that part 005's hub implements
' (its log, schedule and remote playout pieces) and that no other file of this hub holds: the
' hub answers them from the playout's own database, with the guards its other members use (sign-in, then database).
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Schedule
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Connections.SignalR
    Partial Public Class PlayoutManager

        ''' <summary>The nearest log hour with items from the sequence base, read from the station's playout log.</summary>
        Public Async Function ReadNearestItemSequenceBaseByOffsetAsync(stationId As Integer, sequenceBase As LogItemSequence, maxOffset As Integer, maxHours As Integer) As Task(Of IntegerResult) Implements IPlayoutManager.ReadNearestItemSequenceBaseByOffsetAsync
            If Not IsAuthenticated() Then Return New IntegerResult(0, My.Resources.GeneralResources.NotAuthenticatedText)
            Dim database = My.Application?.MyriadDatabase
            If database Is Nothing Then Return New IntegerResult(0, My.Resources.DatabaseResources.NoDatabaseOpenText)
            Return New IntegerResult(Await database.GetSharedPlayoutLog(stationId, True).ReadNearestItemSequenceBaseByOffsetAsync(sequenceBase, maxOffset, maxHours))
        End Function

        ''' <summary>Writes the clock (sent as JSON) to the database's schedule, answering what the schedule answers.</summary>
        Public Function WriteClockWithFlags(jClock As JObject, flags As Storage.WriteFlags) As Task(Of IntegerResult) Implements IPlayoutManager.WriteClockWithFlags
            If Not IsAuthenticated() Then Return Task.FromResult(New IntegerResult(0, My.Resources.GeneralResources.NotAuthenticatedText))
            Dim database = My.Application?.MyriadDatabase
            If database Is Nothing Then Return Task.FromResult(New IntegerResult(0, My.Resources.DatabaseResources.NoDatabaseOpenText))
            If jClock Is Nothing Then Return Task.FromResult(New IntegerResult(0, "No clock supplied"))
            Dim clock = New JsonSerializer With {.TypeNameHandling = TypeNameHandling.Auto, .SerializationBinder = New LibraryTypesBinder()}.Deserialize(Of Clock)(New JTokenReader(jClock))
            Return Task.FromResult(database.ScheduleStorage.WriteClock(clock, flags))
        End Function

        ''' <summary>The playout's and remote edit servers' locations registered with the playout's database.</summary>
        Public Function ReadPlayoutLocations() As Task(Of ObjectResult(Of List(Of LocationInfo))) Implements IPlayoutManager.ReadPlayoutLocations
            Return ReadLocations(New List(Of LocationInfo.SoftwareTypeEnum) From {LocationInfo.SoftwareTypeEnum.Default, LocationInfo.SoftwareTypeEnum.MyriadRes})
        End Function

        ''' <summary>The locations of the kinds of software asked for, registered with the playout's database.</summary>
        Public Async Function ReadLocations(softwareTypes As List(Of LocationInfo.SoftwareTypeEnum)) As Task(Of ObjectResult(Of List(Of LocationInfo))) Implements IPlayoutManager.ReadLocations
            If Not IsAuthenticated() Then Return New ObjectResult(Of List(Of LocationInfo))(Nothing, My.Resources.GeneralResources.NotAuthenticatedText)
            Dim database = My.Application?.MyriadDatabase
            If database Is Nothing Then Return New ObjectResult(Of List(Of LocationInfo))(Nothing, My.Resources.DatabaseResources.NoDatabaseOpenText)
            Return New ObjectResult(Of List(Of LocationInfo))(Await database.ReadLocationInfosAsync(New MyriadDatabase.ReadLocationParams With {.SilentMode = True, .SoftwareTypes = softwareTypes}))
        End Function

        ''' <summary>Binds the type names that a client's JSON carries only to the GaldeLio libraries' types; any other type is refused.</summary>
        Private Class LibraryTypesBinder
            Inherits Newtonsoft.Json.Serialization.DefaultSerializationBinder

            Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
                Dim boundType As Type = MyBase.BindToType(assemblyName, typeName)
                If boundType Is Nothing OrElse Not boundType.Assembly.GetName().Name.StartsWith("GaldeLio.", StringComparison.Ordinal) Then
                    Throw New JsonSerializationException($"Type {typeName} is not permitted.")
                End If
                Return boundType
            End Function
        End Class

    End Class
End Namespace
