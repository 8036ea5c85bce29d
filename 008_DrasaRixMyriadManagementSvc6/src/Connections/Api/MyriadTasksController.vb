Imports System.Web.Http
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks

Namespace Connections.Api

    Public Class MyriadTasksController
        Inherits ApiController

        <HttpGet()>
        Public Function GetScheduledMyriadTasks() As ObjectResult(Of List(Of MyriadTaskInfo))
            Try
                ' The list is taken through CloneEx before it is edited, and ParamsString is
                ' cleared only on that result, not on ScheduledMyriadTasks itself.
                Dim colTasks = CloneObject.CloneEx(Of List(Of MyriadTaskInfo))(ManagementService6.TaskManager.ScheduledMyriadTasks)

                For Each thisItem In colTasks
                    ' Null this to save bandwidth - clients will fill it in anyway
                    thisItem.ParamsString = Nothing
                Next


                Return New ObjectResult(Of List(Of MyriadTaskInfo))(colTasks)
            Catch ex As Exception
                ' The error is reported and Nothing is returned, which gives the caller an empty
                ' response.
                ___BRDebug.ReportError("failed to return version", ex, True, False)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The integer taskReference is bound from the query string, for example POST
        ''' api/MyriadTasks/StartMyriadTask?taskReference=12. The request is refused unless the
        ''' service settings allow manual starts.
        ''' </summary>
        <HttpPost()>
        Public Async Function StartMyriadTask(taskReference As Integer) As Task(Of BooleanResult)
            Try
                If Not ManagementService6.ServiceSettings.EnableManualMyriadTaskStart Then
                    Return New BooleanResult() With {.FailMessage = My.Resources.ServiceDaemonResources.ManuallyStartingTasksNotEnabledOnThisMyriadPlayoutManagementServiceText}
                End If

                ' The task manager's BooleanResult is passed through unchanged.
                Return Await ManagementService6.TaskManager.TriggerMyriadTaskAsync(taskReference)
            Catch ex As Exception
                ___BRDebug.ReportError("failed to return version", ex, True, False)
                ' An exception becomes a failed BooleanResult carrying the exception message, so
                ' the client receives a result object instead of an HTTP error.
                Return New BooleanResult() With {.FailMessage = ex.Message}
            End Try
        End Function

    End Class

End Namespace
