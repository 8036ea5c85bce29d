Imports System.IO
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadRemote6.Serverd
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' Part 005's log editing and scheduling pieces through its hub, made as the program makes it (the
''' Application and engine in an application domain of their own, as WPF allows one Application per
''' process): calls from a caller that has no session are refused.
''' </summary>
Public Class Part005LogTests
    Implements IDisposable

    Private ReadOnly _Domain As AppDomain
    Private ReadOnly _Host As Part005LogHost

    Public Sub New()
        _Domain = AppDomain.CreateDomain("part005log-" & Guid.NewGuid.ToString("N"), Nothing,
                                         New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory})
        _Host = DirectCast(_Domain.CreateInstanceAndUnwrap(GetType(Part005LogHost).Assembly.FullName, GetType(Part005LogHost).FullName), Part005LogHost)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        AppDomain.Unload(_Domain)
    End Sub

    <Fact>
    Public Sub LogAndClockCallsWithoutASessionAreRefused()
        Assert.StartsWith("False", _Host.ReadHourWithoutSession())
        Assert.Equal(0, _Host.WriteClockWithoutSession())
    End Sub

End Class

''' <summary>The program's Application and engine, and hubs made for a caller that never signed in.</summary>
Public Class Part005LogHost
    Inherits MarshalByRefObject

    Private ReadOnly _App As GaldeLio.MyriadRemote6.Serverd.Application

    Public Sub New()
        _App = New GaldeLio.MyriadRemote6.Serverd.Application()
        _App.LoggingBasePath = Path.Combine(Path.GetTempPath(), "Part005Logs")
        RemoteEditEngine.Current = New RemoteEditEngine(Windows.Threading.Dispatcher.CurrentDispatcher, New RESSettings, True)
    End Sub

    Private Shared Function Hub() As ConnectionSr
        Return New ConnectionSr With {.Context = New Microsoft.AspNet.SignalR.Hubs.HubCallerContext("no-session")}
    End Function

    ''' <summary>Reads the coming hour's items; answers "success items".</summary>
    Public Function ReadHourWithoutSession() As String
        Dim sequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(Date.UtcNow.AddHours(1))
        Dim result = Hub().ReadLogItemsFromSequence(1, New LogItemSequence(sequenceBase, 0), New LogItemSequence(sequenceBase, MyriadLog.SequenceLastHourIndex), LogItemAdditionalInfoEnum.None, "")
        Return $"{result.Success} {result.Result?.Count}"
    End Function

    ''' <summary>Writes a clock as a client sends it; answers its reference (0 when refused).</summary>
    Public Function WriteClockWithoutSession() As Integer
        Return Hub().WriteClock(JObject.FromObject(New Schedule.Clock With {.ClockName = "Breakfast", .StationId = 1})).Result.Result
    End Function

End Class
