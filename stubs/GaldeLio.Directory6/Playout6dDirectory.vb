' Stand-in for the maker's GaldeLio.Directory6 library (the directory/security database client),
' which no registry serves: what part 001 (the playout engine daemon) calls. No directory server
' is reached here: events are kept in memory, statistics go nowhere, and the contacts that may log in
' are counted from those the directory holds.
Imports GaldeLio.Common6

Namespace GaldeLio.Directory6

    Public Enum DirectoryEventStatusEnum
        None = 0
        Unknown = 1
        Success = 2
        Failed = 3
        Failure = Failed
        Complete = 4
        ReportedOk = 5
        Logged = 6
        LogicEvent = 7
    End Enum

    Public Enum EventTypeEnum
        Unknown = 0
        Startup = 2004
    End Enum

    Public Enum EventLevelEnum
        Information = 0
        Warning = 1
        [Error] = 2
    End Enum

    Partial Public Class EventItem

        Public Property EventId As Integer
        Public Property EventLevel As Integer
        Public Property Status As DirectoryEventStatusEnum

        Public Sub New()
        End Sub

        Public Sub New(eventId As Integer, eventLevel As Integer, description As String, status As DirectoryEventStatusEnum)
            Me.EventId = eventId
            Me.EventLevel = eventLevel
            Me.Description = If(description, "")
            Me.Status = status
        End Sub

        Public Sub New(eventType As EventTypeEnum, eventLevel As EventLevelEnum, description As String, status As DirectoryEventStatusEnum)
            Me.New(CInt(eventType), CInt(eventLevel), description, status)
        End Sub

    End Class

    Partial Public Class DirectorySettingsClass
        Public Property AutoRemoveLogEvents As Boolean
    End Class

    Partial Public Class DirectoryDatabase

        ''' <summary>Notes that the application has closed (kept with the other events).</summary>
        Public Function LogApplicationClosedAsync(info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo, detail As String) As Task
            Return AddEventAsync(New EventItem(0, 0, $"{info?.ProductName} closed {detail}".Trim, DirectoryEventStatusEnum.None))
        End Function

        ''' <summary>How many contacts may log in, counted as the overload with excluded login names counts them (leaving out the Administrator unless administrators are included).</summary>
        Public Async Function ReadNumberLoginEnabledContactsAsync(includeAdministrators As Boolean, silentMode As Boolean) As Task(Of Integer)
            Return (Await ReadNumberLoginEnabledContactsAsync(If(includeAdministrators, Nothing, New List(Of String) From {"Administrator"}))).Result
        End Function

        ''' <summary>Housekeeping of the directory: what it keeps is in memory and needs none.</summary>
        Public Function RunHouseKeepingAsync() As Task(Of BooleanResult)
            Return Task.FromResult(New BooleanResult(True))
        End Function

        Public Function SendDatabaseStatisticsAsync(props As Dictionary(Of String, String), force As Boolean) As Task
            Return Task.CompletedTask
        End Function

        Public Sub SendMetrics(force As Boolean, props As Dictionary(Of String, String))
        End Sub

    End Class

End Namespace
