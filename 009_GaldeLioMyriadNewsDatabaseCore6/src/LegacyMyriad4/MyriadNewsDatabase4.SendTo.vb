' Sends stored news stories to configured "send to" locations and supplies the icons the interface
' shows for those locations and categories. PublishNewsStoryToSendToAsync checks its inputs and
' reads the story. It then finds the location in _SendToLocations and, for CMS locations, writes a
' temporary INI file and launches a per-location executable that receives the file path.
' ReadSendToLocationImageAsync uses the same location list to choose an icon. The methods read the
' _SendToLocations, _FileLocations, _DatabaseDescription and _CategoryIcons fields but never
' assign them.
Imports System.IO
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.SendTo
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadDatabaseCore6.News.Streaming
Imports GaldeLio.MyriadDatabaseCore6.Scheduling
Imports GaldeLio.MyriadNewsDatabaseCore6.My.Resources
Imports Newtonsoft.Json

Namespace LegacyMyriad4
Partial Public Class MyriadNewsDatabase4
    Implements INewsDatabase, INewsSr6

    ''' <inheritdoc/>
    Public Async Function PublishNewsStoryToSendToAsync(storyReference As Integer, sendToLocationId As Integer, params As SendToParams) As Task(Of BooleanResult) Implements INewsDatabase.PublishNewsStoryToSendToAsync
        ' A missing params object is replaced with defaults, so the debug serialization and the
        ' later read of CategoryReference do not fail on Nothing.
        If params Is Nothing Then
            params = New SendToParams
        End If
        ___BRDebug.EnterMethod2(DebugMode.Verbose, $"{storyReference} , {sendToLocationId}, {JsonConvert.SerializeObject(params)}")
        ' Zero and negative references are rejected before any database read takes place.
        If storyReference <= 0 Then
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "Invalid story reference")
            Return New BooleanResult(False, NewsResources.InvalidStoryReferenceErrorText)
        Else

            ' A failed read can come back in two forms: no wrapper at all, or a wrapper with no
            ' Result. The second form passes its exception and FailMessage on to the caller.
            Dim storyResult = Await ReadStoryAsync(storyReference)
            Dim story = storyResult
            If story Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Verbose, "Story failed to read")
                Return New BooleanResult(False, NewsResources.StoryFailedToReadText)
            ElseIf story.Result Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Verbose, "Story read failed ")
                Return New BooleanResult(False, story.Exception) With {.FailMessage = story.FailMessage}
            Else
                ' The list check comes before the id check, so with no locations loaded even an
                ' invalid id reports "no send to locations".
                If _SendToLocations Is Nothing Then
                    ___BRDebug.ExitMethod2(DebugMode.Verbose, "No send to locations")
                    Return New BooleanResult(False, NewsResources.NoSendToLocationsFoundText)

                ElseIf sendToLocationId <= 0 Then
                    ___BRDebug.ExitMethod2(DebugMode.Verbose, "Invalid location id")
                    Return New BooleanResult(False, NewsResources.InvalidLocationIDText)
                Else
                    ' If several locations share an Id, the first match wins.
                    Dim targetLocation = _SendToLocations.Where(Function(xx) xx.Id = sendToLocationId).FirstOrDefault
                    If targetLocation Is Nothing Then
                        ___BRDebug.ExitMethod2(DebugMode.Verbose, "send to location not found")
                        Return New BooleanResult(False, NewsResources.SendToLocationNotFoundText)
                    Else
                        ' Only MyriadNewsCMS has a case here. Any other file type leaves the
                        ' Select and reaches the "not supported" result at the end.
                        Select Case targetLocation.FileType
                            Case SendToLocation.SendToFileTypeEnum.MyriadNewsCMS
                                ' The settings must be CMSSettings because their Name becomes part
                                ' of the executable's file name, so a blank name is also rejected.
                                If Not TypeOf targetLocation.Settings Is CMSSettings Then
                                    ___BRDebug.ExitMethod2(DebugMode.Verbose, "send to had no settings")
                                    Return New BooleanResult(False, NewsResources.SendToLocationDoesNotHaveVaLidCMSSettingsText)
                                Else
                                    If String.IsNullOrWhiteSpace(targetLocation.Settings.Name) Then
                                        ___BRDebug.ExitMethod2(DebugMode.Verbose, "send to had no settings.name")
                                        Return New BooleanResult(False, NewsResources.SendToLocationDoesNotHaveAValidCMSNameErrorText)
                                    Else
                                        ' The General section passes the profile, connection
                                        ' string, database name and news folder, so the launched
                                        ' program can reach the same database as this instance.
                                        Dim ini = New IniFile.Ini From {
                                            New IniFile.Section("General") From {
                                                New IniFile.Property("ProfileName", _FileLocations.ProfileName),
                                                New IniFile.Property("SqlConnect", _DatabaseDescription.DBConnect),
                                                New IniFile.Property("Database", _DatabaseDescription.DBName),
                                                New IniFile.Property("NewsPath", _FileLocations.News)
                                            }
                                        }
                                        Dim storySection = New IniFile.Section("Story")
                                        With storySection
                                            .Add(New IniFile.Property("StoryId", story.Result.Reference))
                                            If story.Result.MediaAttachments?.Any Then
                                                ' Audio keys are numbered from 1 by attachment
                                                ' position, hence index - 1 for the list.
                                                ' Attachments with no local location are skipped,
                                                ' which leaves gaps: if only the second of three has
                                                ' none, the keys are Audio1 and Audio3.
                                                For index = 1 To story.Result.MediaAttachments.Count
                                                    Dim audioLocation = _MyriadDatabase.Media.ReadItemLocation(story.Result.MediaAttachments(index - 1).MediaId, DataLocations.LocationTypeEnum.Local, True)
                                                    If audioLocation > "" Then
                                                        .Add(New IniFile.Property("Audio" & index, audioLocation))
                                                    End If
                                                Next
                                            End If
                                        End With
                                        ini.Add(storySection)
                                        Dim publishSection = New IniFile.Section("Publish")
                                        With publishSection
                                            .Add(New IniFile.Property("CategoryReference", params.CategoryReference))
                                            If params.StartDateUtc.HasValue Then
                                                ' The date is converted to UTC and written in the
                                                ' round-trip "o" format. A value whose Kind is
                                                ' Unspecified is treated as local time by
                                                ' ToUniversalTime.
                                                .Add(New IniFile.Property("StartDateUtc", params.StartDateUtc.Value.ToUniversalTime.ToString("o")))
                                            End If
                                            If params.EndDateUtc.HasValue Then
                                                .Add(New IniFile.Property("EndDateUtc", params.EndDateUtc.Value.ToUniversalTime.ToString("o")))
                                            End If
                                            ' AutoPublish is always written as 1; no parameter
                                            ' controls it.
                                            .Add(New IniFile.Property("AutoPublish", 1))
                                        End With
                                        ini.Add(publishSection)
                                        ' This method never deletes the INI file, and the launched
                                        ' program must still be able to read it after Start
                                        ' returns.
                                        Dim fn = ___BRGeneral.GetTempFilename("ini")
                                        ini.SaveTo(fn)
                                        ' The executable name is built from the location name, so
                                        ' a location named Web runs MyriadNewsPostWeb.exe from the
                                        ' profile's local CMS application folder.
                                        Dim fullPath = Path.Combine(NewsDbCoreShared.GetLocalNewsCMSAppPath(MyriadDatabase.FileLocations.ProfileName), "MyriadNewsPost" & targetLocation.Settings.Name & ".exe")
                                        Dim args = ""
                                        ' The command line carries the INI path under the /params
                                        ' switch. The /debug switch is added only while debugging
                                        ' is enabled here.
                                        args = ModGeneral.AddStringSection2(args, "/params", fn, "=", False, " ")
                                        If ___BRDebug.DebugEnabled Then
                                            args &= " /debug"
                                        End If
                                        Try
                                            ' Success means the process started, not that the
                                            ' story was published, because the method never waits
                                            ' for the process to exit. Disposing the Process
                                            ' object releases only the handle; the program keeps
                                            ' running.
                                            Dim startedProcess = Diagnostics.Process.Start(fullPath, args)
                                            Dim result = Not startedProcess Is Nothing
                                            startedProcess?.Dispose()
                                            ___BRDebug.ExitMethod2(DebugMode.Verbose, $"Result:{result}")
                                            Return New BooleanResult(result)
                                        Catch ex As Exception
                                            Dim msg = ___BRDebug.ReportError(NewsResources.RunningTheSendToCMSApplicationErrorText, ex, True)
                                            ___BRDebug.ExitMethod2(DebugMode.Verbose, "Process.Start failed")
                                            Return New BooleanResult(False, ex) With {.FailMessage = msg}
                                        End Try
                                    End If
                                End If
                        End Select
                        ' Reached only by location types that have no case in the Select above.
                        ___BRDebug.ExitMethod2(DebugMode.Verbose, $"This type of Send To location ({targetLocation.FileType}) is not supported")
                        Return New BooleanResult(False, String.Format(NewsResources.TypeOfSendToLocationIsNotSupportedErrorText, targetLocation.FileType))
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' The null-conditional lookup means that a missing location list and an unknown id both give
    ''' the same "could not be found" result.
    ''' </summary>
    Public Async Function ReadSendToLocationImageAsync(sendToLocationId As Integer) As Task(Of ObjectResult(Of Byte())) Implements INewsDatabase.ReadSendToLocationImageAsync
        Dim location = _SendToLocations?.Where(Function(xx) xx.Id = sendToLocationId).FirstOrDefault
        If location Is Nothing Then
            ' This await exists only to satisfy the Async signature; nothing here actually waits.
            Await Task.CompletedTask
            Return New ObjectResult(Of Byte())(NewsResources.SendToLocationCouldNotBeFoundErrorText, Nothing)
        Else
            Select Case location.FileType
                Case SendToLocation.SendToFileTypeEnum.MyriadNewsCMS
                    ' Every CMS location shares one icon file in the news folder, so the id only
                    ' selects the file type.
                    Dim iconPath = Path.Combine(_FileLocations.News, "CMSPublish.ico")
                    If Not File.Exists(iconPath) Then
                        ' A missing icon file gives an empty array plus a FileNotFoundException
                        ' rather than Nothing.
                        Return New ObjectResult(Of Byte())(Array.Empty(Of Byte), New FileNotFoundException)
                    Else
                        Return New ObjectResult(Of Byte())(File.ReadAllBytes(iconPath))
                    End If
                ' Non-CMS types have no icon and fail the same way as a missing CMS icon file.
                Case Else
                    Return New ObjectResult(Of Byte())(Array.Empty(Of Byte), New FileNotFoundException)
            End Select
        End If
    End Function

    ''' <inheritdoc/>
    Public Async Function ReadDestinationsAsync() As Task(Of ObjectResult(Of List(Of Category))) Implements INewsDatabase.ReadDestinationsAsync
        ' No destinations are read; callers always get an empty list.
        Await Task.CompletedTask
        Return New ObjectResult(Of List(Of Category))(New List(Of Category))
    End Function

    ''' <summary>
    ''' Returns the _CategoryIcons dictionary as currently held; nothing is loaded or read from disk
    ''' here.
    ''' </summary>
    Public Async Function GetCategoryIcons() As Task(Of ObjectResult(Of Dictionary(Of String, Byte()))) Implements INewsDatabase.GetCategoryIcons
        Await Task.CompletedTask
        Return New ObjectResult(Of Dictionary(Of String, Byte()))(_CategoryIcons)
    End Function
End Class
End Namespace
