Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6.ImporterGroups
Imports GaldeLio.MyriadAutoImporter6d.My.Resources
Imports GaldeLio.MyriadMediaEngineCore6
Imports System.Net.Http
Imports System.Web.Http

Namespace Connections.Api

    ''' <summary>
    ''' Group-level commands. used by ImportGroupViewModel
    ''' </summary>
    Public Class AutoImporterController
        Inherits ApiController

        ''' <summary>
        ''' starts an importer group
        ''' </summary>
        ''' <param name="reference">Reference of importer group</param>
        ''' <returns>Returns BooleanResult True if successful.
        ''' If group does not exist, returns error. We cannot start non-existing groups</returns>
        <HttpPost, Authorize, AuthorizeByApiKey(NeedsWritePermission:=True)>
        Public Async Function StartImporterGroup(ByVal reference As Integer) As Task(Of BooleanResult)
            EnterMethod2(DebugMode.Info, "")

            '--- validate reference
            If reference <= 0 Then
                ' References must be positive. Zero and negative values are rejected before any
                ' lookup.
                ExitMethod2(DebugMode.Info, "Reference is 0")
                Return New BooleanResult(False, ImporterGroupResources.InvalidGroupReferenceErrorText)
            End If

            '--- find group
            Dim group As ImporterGroup = AutoImporter.AutoImportEngine.Current.Groups.Where(Function(g) g.Reference = reference).FirstOrDefault

            ' FirstOrDefault gives Nothing when no group has this reference. If several groups
            ' share it, the first one is used.
            If group Is Nothing Then
                ExitMethod2(DebugMode.Info, $"Group with reference {reference} not found.")
                Return New BooleanResult(False, ImporterGroupResources.ImporterGroupNotFoundErrorText)
            End If

            ' Starting a group that is already enabled is a no-op that returns True without
            ' initialising it again.
            If group.IsEnabled Then
                ExitMethod2(DebugMode.Info, "Group already running.")
                Return BooleanResult.TrueResult
            End If

            '--- start group
            group.IsEnabled = True

            ' IsEnabled is set before initialisation runs. The response reports only the result of
            ' InitialiseGroupAsync.
            Dim ret As Boolean = Await group.InitialiseGroupAsync(group.GetLogPath(AutoImporter.AutoImportEngine.Current.LoggingBasePath), True)
            ExitMethod2(DebugMode.Info, "")
            Return New BooleanResult(ret)
        End Function

        ''' <summary>
        ''' stops an importer group. if not running, still returns true
        ''' </summary>
        ''' <param name="reference">Reference of importer group</param>
        ''' <returns>Returns BooleanResult True if successful.
        ''' If group does not exist, returns error.</returns>
        <HttpPost, Authorize, AuthorizeByApiKey(NeedsWritePermission:=True)>
        Public Function StopImporterGroup(ByVal reference As Integer) As BooleanResult
            EnterMethod2(DebugMode.Info, "")

            '--- validate reference
            If reference <= 0 Then
                ExitMethod2(DebugMode.Info, "Reference is 0")
                Return New BooleanResult(False, ImporterGroupResources.InvalidGroupReferenceErrorText)
            End If

            '--- find group
            Dim group As ImporterGroup = AutoImporter.AutoImportEngine.Current.Groups.Where(Function(g) g.Reference = reference).FirstOrDefault

            If group Is Nothing Then
                ExitMethod2(DebugMode.Info, $"Group with reference {reference} not found.")
                Return New BooleanResult(False, ImporterGroupResources.ImporterGroupNotFoundErrorText)
            End If

            ' Stopping a group that is already stopped counts as success, so repeated stop
            ' requests are harmless.
            If Not group.IsEnabled Then
                ExitMethod2(DebugMode.Info, "Group already stopped.")
                Return BooleanResult.TrueResult
            End If

            '--- stop group
            group.IsEnabled = False

            ' IsEnabled is cleared before ShutdownGroup is called. True is returned without
            ' checking any result from the shutdown.
            group.ShutdownGroup()

            ExitMethod2(DebugMode.Info, "")
            Return BooleanResult.TrueResult
        End Function

        ''' <summary>
        ''' Checks an importer group now
        ''' </summary>
        ''' <param name="reference">Reference of importer group</param>
        ''' <returns>Returns BooleanResult True if successful.
        ''' If group does not exist, returns error. If group is stopped, returns False</returns>
        <HttpPost, Authorize, AuthorizeByApiKey(NeedsWritePermission:=True)>
        Public Function CheckNow(ByVal reference As Integer) As BooleanResult
            EnterMethod2(DebugMode.Info, "")

            '--- validate reference
            If reference <= 0 Then
                ExitMethod2(DebugMode.Info, "Reference is 0")
                Return New BooleanResult(False, ImporterGroupResources.InvalidGroupReferenceErrorText)
            End If

            '--- find group
            Dim group As ImporterGroup = AutoImporter.AutoImportEngine.Current.Groups.Where(Function(g) g.Reference = reference).FirstOrDefault

            If group Is Nothing Then
                ExitMethod2(DebugMode.Info, $"Group with reference {reference} not found.")
                Return New BooleanResult(False, ImporterGroupResources.ImporterGroupNotFoundErrorText)
            End If

            ' Unlike stop, this returns False for a disabled group, because a stopped group is not
            ' checked.
            If Not group.IsEnabled Then
                ExitMethod2(DebugMode.Info, "Group is stopped.")
                Return BooleanResult.FalseResult
            End If

            '--- check group
            AutoImporter.AutoImportEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.AutoImport, $"Remote request to check Group '{group.GroupName}'")
            ' The log entry is written before the command executes. True means the command was
            ' executed, not that anything was found or imported.
            group.CheckNowCommand.Execute()

            ExitMethod2(DebugMode.Info, "")
            Return BooleanResult.TrueResult
        End Function

    End Class

End Namespace
