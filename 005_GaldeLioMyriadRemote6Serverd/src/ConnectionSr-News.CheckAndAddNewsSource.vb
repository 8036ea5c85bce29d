' Exposes news-source operations on the SignalR hub to remote clients, returning result objects
' that carry either a value or a failure message instead of throwing. CheckNewsSourceForStories
' does no database work: it validates its input and publishes a HasNewStory message on the
' MyriadNews topic. AddNewsSource and ReadNewsSourceConfiguration run the same chain of checks:
' news database enabled, caller's connection found, feature granted, database open, not legacy,
' and a News6 database. They then resolve a template file either beside the running assembly or in
' the News Sources folder. AddNewsSource copies that template to a new configuration file, writes
' the source, removes the copy if the write fails, and then announces SourceAdded.
Option Strict On
Option Explicit On

Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6.Database
Imports GaldeLio.MyriadNewsDatabaseCore6.Sources
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.News


Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)

#Region "INewsSr"

#Region "Event Triggers"

#Region "Feature Status"

#End Region 'Feature Status

#End Region 'Event Triggers

#Region "Sources"

    ''' <summary>
    ''' Returns True once the request has been published, not when stories have been found; any
    ''' reference of zero or below is refused before anything is sent.
    ''' </summary>
    Public Async Function CheckNewsSourceForStories(reference As Integer) As Task(Of BooleanResult) Implements INewsSr.CheckNewsSourceForStories
        'No Log as calls so often

        'Check
        If reference <= 0 Then Return New BooleanResult(False, PlayoutStringResources.InvalidSourceReferenceText)
        ' Any failure from the shared access check is passed straight back to the caller as this
        ' method's result.
        Dim accessFailure = GetNewsSourceAccessFailure()
        If accessFailure IsNot Nothing Then Return accessFailure
        ' Without a messaging provider there is no channel to reach the news service, so the call
        ' fails rather than silently doing nothing.
        If RemoteEditEngine.Current.AzureMessagingProvider Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.NoAzureMessagingProviderText)

        Dim msg = New NewsMessage With {.SettingsType = NewsMessage.SettingsTypeEnum.HasNewStory}
        msg.SourceReference = reference

        ' There is no Try here, so an exception from the send faults the returned task instead of
        ' becoming a False result.
        Await RemoteEditEngine.Current.AzureMessagingProvider.SendTopicMessageAsync(New TopicStructure(TopicStructure.TopicEnum.MyriadNews), msg)

        Return BooleanResult.TrueResult()
    End Function

    ''' <summary>
    ''' On success returns the source's Reference; every failure path returns 0 with a message or
    ''' the caught exception.
    ''' </summary>
    Public Async Function AddNewsSource(template As SourceTemplateInfo, source As NewsSource) As Task(Of IntegerResult) Implements INewsSr.AddNewsSource
        Await Task.CompletedTask

        DebugMode.EnterMethod()

        'Setup
        Dim configFileName As String = Nothing

        'Check
        If Not My.MyWpfExtension.Application.RemoteEditServerSettings.UseNewsDatabase Then
            ' This early return happens before the Try, so the Finally that calls ExitMethod does
            ' not cover it and the exit is logged here.
            DebugMode.ExitMethod("News database access disabled")
            Return New IntegerResult(0, PlayoutStringResources.RESNotConfiguredToUseMyriadNewsDatabaseText)
        End If

        Try
            ' The connection is looked up by SignalR connection id; if the lookup yields Nothing,
            ' the next line throws and the outer Catch reports it.
            Dim remote = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remote.UpdateMessageReceivedDate()

            'Check
            If Not remote.CanRemoteAccessMyriadNews Then
                DebugMode.Append("Does not have Myriad News feature")
                Return New IntegerResult(0, RESStringResources.StationNotEnabledForRemoteMyriadNewsAccessText)
            End If
            If remote.MyriadNewsDatabase Is Nothing Then Return New IntegerResult(0, PlayoutStringResources.NoNewsDatabaseOpenText)
            If My.MyWpfExtension.Application.RemoteEditServerSettings.IsLegacyNewsSEDatabase Then
                DebugMode.Append("Cannot read News Sources remotely")
                Return New IntegerResult(0, PlayoutStringResources.CannotReadNewsSourcesRemotelyText)
            End If
            ' The write below is only available on NewsDatabase, so any other open news database
            ' type is rejected.
            Dim db = TryCast(remote.MyriadNewsDatabase, NewsDatabase)
            If db Is Nothing Then
                DebugMode.Append("Not a News6 Database")
                Return New IntegerResult(0, PlayoutStringResources.NotANews6DatabaseText)
            End If

            If template Is Nothing Then
                DebugMode.Append("No Configuration Template specified.")
                Return New IntegerResult(0, PlayoutStringResources.NoConfigurationTemplateSpecifiedText)
            End If

            'Work out template file
            Dim templateFolder As String
            ' ApplicationFolder templates live under the executing assembly's directory in
            ' News\NewsTemplates; every other location uses the Sources folder of the station's
            ' News files.
            If template.Location = NewsTemplateLocationTypeEnum.ApplicationFolder Then
                templateFolder = IO.Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location), "News", "NewsTemplates")
            Else
                templateFolder = IO.Path.Combine(remote.MyriadDatabase.FileLocations.News, "Sources")
            End If
            ' Path.Combine returns Filename unchanged when it is rooted, and ".." segments can
            ' climb out, so the containment check below is needed before the file is used.
            Dim templateFile As String = IO.Path.Combine(templateFolder, template.Filename)

            'Check our source file exists
            If Not IsPathInsideFolder(templateFile, templateFolder) OrElse Not CheckFileExists(templateFile) Then
                DebugMode.Append("Configuration Template file not found.")
                Return New IntegerResult(0, PlayoutStringResources.ConfigurationTemplateFileNotFoundText)
            End If

            'Get config file name
            configFileName = IO.Path.Combine(remote.MyriadDatabase.FileLocations.News, "Sources", ModGeneral.SanitiseString(source.Name))
            ' The target name is derived from the sanitised source name, so two sources whose
            ' names sanitise alike collide here; this return is inside the Try but not an
            ' exception, so the existing file is not deleted.
            If CheckFileExists(configFileName) Then
                DebugMode.Append("Configuration Template file already exists.")
                Return New IntegerResult(0, PlayoutStringResources.ConfigurationTemplateFileAlreadyExistsText)
            End If

            'Copy file
            Try
                ' File.Copy does not overwrite, so a file created after the existence check makes
                ' this throw and the caller gets the copy error message.
                IO.File.Copy(templateFile, configFileName)
            Catch ex As Exception
                DebugMode.Append("Could not copy Configuration Template file to destination: " & ex.Message)
                Return New IntegerResult(0, String.Format(PlayoutStringResources.CouldNotCopyConfigurationTemplateFileToDestinationValueText, ex.Message))
            End Try

            ' Only the bare file name is stored on the source; the folder is implied as the News
            ' Sources folder.
            source.ConfigurationFile = IO.Path.GetFileName(configFileName)

            ' The configuration file already exists at this point, so any failure from here on
            ' must remove it.
            Dim res = Await db.WriteNewsSourceAsync(source, True)
            If Not res.Result Then
                'failed for some reason, so the copied configuration file goes as in the Catch below
                Try
                    ' Delete errors are ignored so that the caller still receives the database's
                    ' failure message.
                    DFSDelete(configFileName)
                Catch
                End Try
                Return New IntegerResult(0, res.FailOrExceptionMessage)
            Else
                If RemoteEditEngine.Current.AzureMessagingProvider IsNot Nothing Then
                    Dim msg = New NewsMessage With {.SettingsType = NewsMessage.SettingsTypeEnum.SourceAdded}
                    ' The message and the returned value both use source.Reference as it stands
                    ' after the write.
                    msg.SourceReference = source.Reference
                    Await RemoteEditEngine.Current.AzureMessagingProvider.SendTopicMessageAsync(New TopicStructure(TopicStructure.TopicEnum.MyriadNews), msg)
                End If

                Return New IntegerResult(source.Reference)
            End If
        Catch ex As Exception
            ' Every unexpected exception is reported with the same connection error text, whatever
            ' its actual cause.
            ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)

            'If we have had problems, make sure we clear up first!
            If configFileName IsNot Nothing Then
                ' configFileName is set only once the target path is computed, so exceptions
                ' thrown before that point skip the cleanup.
                Try
                    DFSDelete(configFileName)
                Catch
                    'Don't care
                End Try
            End If

            ' The exception itself is wrapped with a value of 0, matching the failure convention
            ' of the checks above.
            Return New IntegerResult(0, ex)
        Finally
            DebugMode.ExitMethod()
        End Try
    End Function

    ''' <summary>
    ''' Parses a template for the client without copying it or touching the database; the checks and
    ''' the template path resolution mirror AddNewsSource.
    ''' </summary>
    Public Async Function ReadNewsSourceConfiguration(template As SourceTemplateInfo) As Task(Of ObjectResult(Of NewsSourceConfiguration)) Implements INewsSr.ReadNewsSourceConfiguration
        Await Task.CompletedTask

        DebugMode.EnterMethod()

        'Setup
        Dim configFileName As String = Nothing

        'Check
        If Not My.MyWpfExtension.Application.RemoteEditServerSettings.UseNewsDatabase Then
            ' As in AddNewsSource, this return is outside the Try, so ExitMethod has to be called
            ' here.
            DebugMode.ExitMethod("News database access disabled")
            Return New ObjectResult(Of NewsSourceConfiguration)(Nothing, PlayoutStringResources.RESNotConfiguredToUseMyriadNewsDatabaseText)
        End If

        Try
            Dim remote = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remote.UpdateMessageReceivedDate()

            'Check
            If Not remote.CanRemoteAccessMyriadNews Then
                DebugMode.Append("Does not have Myriad News feature")
                Return New ObjectResult(Of NewsSourceConfiguration)(Nothing, RESStringResources.StationNotEnabledForRemoteMyriadNewsAccessText)
            End If
            If remote.MyriadNewsDatabase Is Nothing Then Return New ObjectResult(Of NewsSourceConfiguration)(Nothing, PlayoutStringResources.NoNewsDatabaseOpenText)
            If My.MyWpfExtension.Application.RemoteEditServerSettings.IsLegacyNewsSEDatabase Then
                DebugMode.Append("Cannot read News Sources remotely")
                Return New ObjectResult(Of NewsSourceConfiguration)(Nothing, PlayoutStringResources.CannotReadNewsSourcesRemotelyText)
            End If
            Dim db = TryCast(remote.MyriadNewsDatabase, NewsDatabase)
            If db Is Nothing Then
                DebugMode.Append("Not a News6 Database")
                Return New ObjectResult(Of NewsSourceConfiguration)(Nothing, PlayoutStringResources.NotANews6DatabaseText)
            End If

            If template Is Nothing Then
                DebugMode.Append("No Configuration Template specified.")
                Return New ObjectResult(Of NewsSourceConfiguration)(Nothing, PlayoutStringResources.NoConfigurationTemplateSpecifiedText)
            End If

            'Work out template file
            Dim templateFolder As String
            If template.Location = NewsTemplateLocationTypeEnum.ApplicationFolder Then
                templateFolder = IO.Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location), "News", "NewsTemplates")
            Else
                templateFolder = IO.Path.Combine(remote.MyriadDatabase.FileLocations.News, "Sources")
            End If
            Dim templateFile As String = IO.Path.Combine(templateFolder, template.Filename)

            'Check our source file exists
            If Not IsPathInsideFolder(templateFile, templateFolder) OrElse Not CheckFileExists(templateFile) Then
                DebugMode.Append("Configuration Template file not found.")
                Return New ObjectResult(Of NewsSourceConfiguration)(Nothing, PlayoutStringResources.ConfigurationTemplateFileNotFoundText)
            End If

            Dim ret = New NewsSourceConfiguration
            ' Parse errors from Read fall through to the Catch below and come back to the caller
            ' as an exception result.
            ret.Read(templateFile)

            Return New ObjectResult(Of NewsSourceConfiguration)(ret)
        Catch ex As Exception
            ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)

            'If we have had problems, make sure we clear up first!
            If configFileName IsNot Nothing Then
                Try
                    DFSDelete(configFileName)
                Catch
                    'Don't care
                End Try
            End If

            ' The caught exception is returned in place of a configuration, so callers must check
            ' the result before using its object.
            Return New ObjectResult(Of NewsSourceConfiguration)(ex)
        Finally
            ' Runs on every path inside the Try, including the early validation returns, so each
            ' entry logged at the start gets a matching exit.
            DebugMode.ExitMethod()
        End Try
    End Function

#End Region 'Sources

#End Region 'INewsSr

End Class
