' These methods are hub calls that let a remote client write news database settings, list news
' source template files and read news sources. Each call runs the same gates in order: the
' server's UseNewsDatabase setting, then lookup of the caller's connection by its SignalR
' connection id, a refresh of its message-received date, the news access check and the
' open-database check. A failed gate returns a result carrying a resource message instead of
' throwing. Any exception inside the Try is reported and wrapped into the returned result.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Categorisation.NewsManagement
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Locations
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.Security
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6.Database
Imports GaldeLio.MyriadNewsDatabaseCore6.Narrations
Imports GaldeLio.MyriadNewsDatabaseCore6.Search
Imports GaldeLio.MyriadNewsDatabaseCore6.Sources
Imports GaldeLio.MyriadNewsDatabaseCore6.Stories
Imports GaldeLio.MyriadNewsDatabaseCore6.Templates
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadPublicData.Core
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.News

Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)
    Implements INewsSr6


    Private Async Function WriteNewsDatabaseSettings(settings As NewsDatabaseSettings) As Task(Of BooleanResult) Implements INewsSr6.WriteNewsDatabaseSettings
        Await Task.CompletedTask
        DebugInfo()

        ' This check sits outside the Try, so it runs before any connection lookup and is never
        ' reported as an error.
        If Not My.Application.RemoteEditServerSettings.UseNewsDatabase Then
            Return New BooleanResult(False, PlayoutStringResources.RESNotConfiguredToUseMyriadNewsDatabaseText)
        End If

        Try
            ' From here on every exception, including one from a failed lookup, is reported with
            ' the couldn't-find-connection text, whatever its real cause.
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()

            If Not remoteConnection.CanRemoteAccessMyriadNews Then
                DebugDetail("Does not have Myriad News feature")
                Return New BooleanResult(False, RESStringResources.StationNotEnabledForRemoteMyriadNewsAccessText)
            End If

            If remoteConnection.MyriadNewsDatabase Is Nothing Then
                Return New BooleanResult(False, PlayoutStringResources.NoNewsDatabaseOpenText)
            End If

            Dim result = Await remoteConnection.MyriadNewsDatabase.WriteDatabaseSettingsAsync(settings)

            ' A topic message is sent only after a successful write and only when an Azure
            ' messaging provider is configured. If sending throws, the catch returns an error
            ' result even though the settings were already written.
            If result.Result AndAlso RemoteEditEngine.Current.AzureMessagingProvider IsNot Nothing Then
                Dim topic = New TopicStructure(TopicStructure.TopicEnum.MyriadNewsTopic)
                Dim message = New GaldeLio.MyriadDatabaseCore6.NewsMessage With {
                    .SettingsType = GaldeLio.MyriadDatabaseCore6.NewsMessage.SettingsTypeEnum.Some
                }
                Await RemoteEditEngine.Current.AzureMessagingProvider.SendTopicMessageAsync(topic, message)
            End If

            ' The database's own result is returned unchanged, including its failure message when
            ' the write did not succeed.
            Return result
        Catch ex As Exception
            ReportError(RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New BooleanResult(ex)
        End Try
    End Function

    Private Async Function ReadNewsConfigurationFiles() As Task(Of ObjectResult(Of List(Of SourceTemplateInfo))) Implements INewsSr6.ReadNewsConfigurationFiles
        ' This gives the Async method an Await; the rest of the body runs synchronously.
        Await Task.CompletedTask
        DebugInfo()

        If Not My.Application.RemoteEditServerSettings.UseNewsDatabase Then
            Return New ObjectResult(Of List(Of SourceTemplateInfo))(Nothing, PlayoutStringResources.RESNotConfiguredToUseMyriadNewsDatabaseText)
        End If

        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()

            If Not remoteConnection.CanRemoteAccessMyriadNews Then
                DebugDetail("Does not have Myriad News feature")
                Return New ObjectResult(Of List(Of SourceTemplateInfo))(Nothing, RESStringResources.StationNotEnabledForRemoteMyriadNewsAccessText)
            End If

            If remoteConnection.MyriadNewsDatabase Is Nothing Then
                Return New ObjectResult(Of List(Of SourceTemplateInfo))(Nothing, PlayoutStringResources.NoNewsDatabaseOpenText)
            End If

            Dim result As New List(Of SourceTemplateInfo)
            ' Installed templates come from News\NewsTemplates beside the running assembly and are
            ' added first, so they come before the database's existing templates in the list;
            ' duplicates across the two sets are kept.
            Dim installedResult = ReadInstalledNewsTemplates(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), "News", "NewsTemplates"))
            If installedResult IsNot Nothing Then
                result.AddRange(installedResult)
            End If

            ' Existing templates come from the Sources folder under the database's News file
            ' location. The DirectCast throws if MyriadDatabase is not a MyriadDatabaseBase, and
            ' the catch turns that into an error result.
            Dim existingResult = ReadExistingNewsTemplates(System.IO.Path.Combine(DirectCast(remoteConnection.MyriadDatabase, MyriadDatabaseBase).FileLocations.News, "Sources"))
            If existingResult IsNot Nothing Then
                result.AddRange(existingResult)
            End If

            ' Make sure that everything is just filename
            For Each sourceTemplateInfo In result
                ' This changes the template objects in place and strips the directory, so
                ' "...\Sources\Weather.xml" becomes "Weather.xml" and the client never sees server
                ' paths.
                sourceTemplateInfo.Filename = System.IO.Path.GetFileName(sourceTemplateInfo.Filename)
            Next

            Return New ObjectResult(Of List(Of SourceTemplateInfo))(result)
        Catch ex As Exception
            ReportError(RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of List(Of SourceTemplateInfo))(ex)
        End Try
    End Function

    ''' <summary>
    ''' No placeholder Await is needed here because ReadNewsSourcesAsync is awaited below.
    ''' </summary>
    Private Async Function ReadNewsSources(locationId As Integer?, silentMode As Boolean) As Task(Of ObjectResult(Of List(Of NewsSource))) Implements INewsSr6.ReadNewsSources
        DebugInfo()

        If Not My.Application.RemoteEditServerSettings.UseNewsDatabase Then
            Return New ObjectResult(Of List(Of NewsSource))(Nothing, PlayoutStringResources.RESNotConfiguredToUseMyriadNewsDatabaseText)
        End If

        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()
            Dim errorText As String

            If Not remoteConnection.CanRemoteAccessMyriadNews Then
                DebugDetail("Does not have Myriad News feature")
                Return New ObjectResult(Of List(Of NewsSource))(Nothing, RESStringResources.StationNotEnabledForRemoteMyriadNewsAccessText)
            End If

            If remoteConnection.MyriadNewsDatabase Is Nothing Then
                Return New ObjectResult(Of List(Of NewsSource))(Nothing, PlayoutStringResources.NoNewsDatabaseOpenText)
            End If

            ' Legacy SE databases are refused before any cast is tried.
            If My.Application.RemoteEditServerSettings.IsLegacyNewsSEDatabase Then
                DebugDetail("Cannot read News Sources remotely")
                Return New ObjectResult(Of List(Of NewsSource))(Nothing, PlayoutStringResources.CannotReadNewsSourcesRemotelyText)
            Else
                ' Get from Db
                Dim newsDb = TryCast(remoteConnection.MyriadNewsDatabase, NewsDatabase)
                ' TryCast yields Nothing for any database type other than NewsDatabase. errorText
                ' only feeds the debug log, and the client receives the resource text.
                If newsDb Is Nothing Then
                    errorText = "Not a News6 Database"
                    DebugDetail(errorText)
                    Return New ObjectResult(Of List(Of NewsSource))(Nothing, PlayoutStringResources.NotANews6DatabaseText)
                End If

                ' locationId may be Nothing and is passed through unchanged, as is silentMode.
                Dim newsSources = Await newsDb.ReadNewsSourcesAsync(locationId, silentMode)
                ' A Nothing list is returned as a result built with no arguments, while an empty
                ' list is returned as a normal successful result.
                If newsSources Is Nothing Then
                    ' This indicates an unloaded or corrupt Db
                    Return New ObjectResult(Of List(Of NewsSource))
                Else
                    Return New ObjectResult(Of List(Of NewsSource))(newsSources)
                End If
            End If
        Catch ex As Exception
            ReportError(RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of List(Of NewsSource))(ex)
        End Try
    End Function
End Class
