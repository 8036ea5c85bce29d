' Publishes a news story to a configured send-to location and supports that feature with two read
' helpers. For a CMS location, the story reference, its media file locations and the publish
' options go into a temporary ini file. That file's path is passed on the command line to an
' external posting executable, which runs as a separate process. Most failures come back as a
' BooleanResult or ObjectResult with a message. The other two methods read the CMS icon for a
' location and list the distinct computer names found in the edit history.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml.Serialization
Imports GaldeLio.Common6
Imports GaldeLio.Common6.OperatingSystem.FileSystem
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.MediaEngCoreShared
Imports GaldeLio.MyriadNewsDatabaseCore6.My.Resources
Imports IniFile
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports System.Data.Common
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json
Imports GaldeLio.MyriadDatabaseCore6.News.SendTo
Imports GaldeLio.Common6.DatabaseMethods

Namespace Database
''' <summary>
''' This class is used for accessing the news work database using objects rather than database.
''' </summary>
''' <remarks></remarks>
    Partial Public Class NewsDatabase
        Implements INotifyPropertyChanged, INewsDatabase

#Region "Send To"

        ''' <summary>
        ''' Checks run in a fixed order: story reference, story read, location list, location id,
        ''' then location lookup. Only the CMS file type is handled; any other type drops out of the
        ''' Select and returns the unsupported result. Success means the posting process started,
        ''' not that it finished.
        ''' </summary>
        Public Async Function PublishNewsStoryToSendToAsync(storyReference As Integer,
                                                            sendToLocationId As Integer,
                                                            params As SendToParams) As Task(Of BooleanResult) Implements GaldeLio.MyriadDatabaseCore6.News.Database.INewsDatabase.PublishNewsStoryToSendToAsync

            ' Null params are swapped for defaults, so the logging below and the Publish section
            ' can read the category and dates without null checks.
            If params Is Nothing Then params = New SendToParams()

            ___BRDebug.EnterMethod2(DebugMode.News, $"{storyReference} , {sendToLocationId}, {JsonConvert.SerializeObject(params)}")

            ' Zero or negative references are rejected before any database read.
            If storyReference <= 0 Then
                ___BRDebug.ExitMethod2(DebugMode.News, "Invalid story reference")
                Return New BooleanResult(False, NewsResources.InvalidStoryReferenceErrorText)
            End If

            ' Read the story
            Dim returnedStory = Await ReadStoryAsync(storyReference)

            ' A Nothing wrapper means the read gave no result at all.
            If returnedStory Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.News, "Story failed to read")
                Return New BooleanResult(False, NewsResources.StoryFailedToReadText)

            ElseIf returnedStory.Result Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.News, "Story read failed ")
                Return New BooleanResult(False, returnedStory.Exception) With {
                                      .FailMessage = returnedStory.FailMessage}
            End If

            ' This check comes before the id check, so a bad id with no locations configured
            ' reports that no locations exist.
            If DatabaseSettings.SendToLocations Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.News, "No send to locations")
                Return New BooleanResult(False, NewsResources.NoSendToLocationsFoundText)
            End If

            If sendToLocationId <= 0 Then
                ___BRDebug.ExitMethod2(DebugMode.News, "Invalid location id")
                Return New BooleanResult(False, NewsResources.InvalidLocationIDText)
            End If

            ' If several locations share the id, the first match is used.
            Dim sendToLocation = DatabaseSettings.SendToLocations.Where(Function(x) x.Id = sendToLocationId).FirstOrDefault

            If sendToLocation Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.News, "send to location not found")
                Return New BooleanResult(False, NewsResources.SendToLocationNotFoundText)
            End If

            ' Select case by the settings
            Select Case sendToLocation.FileType

                Case SendToLocation.SendToFileTypeEnum.CMS

                    ' The settings must be CMSSettings with a non-blank Name. The Name picks the
                    ' executable, for example Name "X" gives MyriadNewsPostX.exe.
                    Dim settings = TryCast(sendToLocation.Settings, CMSSettings)
                    If settings Is Nothing Then
                        ___BRDebug.ExitMethod2(DebugMode.News, "send to had no settings")
                        Return New BooleanResult(False, NewsResources.SendToLocationDoesNotHaveVaLidCMSSettingsText)

                    ElseIf String.IsNullOrWhiteSpace(sendToLocation.Settings.Name) Then
                        ___BRDebug.ExitMethod2(DebugMode.News, "send to had no settings.name")
                        Return New BooleanResult(False, NewsResources.SendToLocationDoesNotHaveAValidCMSNameErrorText)
                    End If

                    ' Generate settings ini file for run

                    ' Configure settings file params
                    Dim ini = New Ini

                    ' These values give the external application the profile, connection string,
                    ' database name and news folder it needs to reach the same data.
                    Dim general = New Section("General")
                    general.Add(New [Property]("ProfileName", _FileLocations.ProfileName))
                    general.Add(New [Property]("SqlConnect", _DatabaseDescription.DBConnect))
                    general.Add(New [Property]("Database", _DatabaseDescription.DBName))
                    general.Add(New [Property]("NewsPath", _FileLocations.News))
                    ini.Add(general)

                    Dim storySection = New Section("Story")
                    With storySection
                        .Add(New [Property]("StoryId", returnedStory.Result.Reference))

                        ' The null-conditional check skips stories with no attachment list as well
                        ' as stories with an empty one.
                        If returnedStory.Result.MediaAttachments?.Any Then
                            ' Keys are numbered from 1 and index the list at i - 1. An attachment
                            ' without a location leaves a gap in the numbering; three attachments
                            ' where the second has none give Audio1 and Audio3.
                            For i = 1 To returnedStory.Result.MediaAttachments.Count
                                Dim itemLocation = _MyriadDatabase.Media.ReadItemLocation(returnedStory.Result.MediaAttachments(i - 1).MediaId, DataLocations.LocationTypeEnum.Segment, True)

                                ' Only attachments that return a location string are written.
                                If itemLocation > "" Then
                                    .Add(New [Property]("Audio" & i, itemLocation))
                                End If
                            Next
                        End If

                    End With
                    ini.Add(storySection)

                    Dim publishSection = New Section("Publish")
                    With publishSection
                        .Add(New [Property]("CategoryReference", params.CategoryReference))

                        ' Dates are converted to UTC and written in the round-trip "o" format. A
                        ' date with no value is left out of the section.
                        If params.StartDateUtc.HasValue Then
                            .Add(New [Property]("StartDateUtc", params.StartDateUtc.Value.ToUniversalTime().ToString("o")))
                        End If

                        If params.EndDateUtc.HasValue Then
                            .Add(New [Property]("EndDateUtc", params.EndDateUtc.Value.ToUniversalTime().ToString("o")))
                        End If

                        .Add(New [Property]("AutoPublish", 1)) 'The scheduler aways assumes that the auto publish property is always on 
                    End With
                    ini.Add(publishSection)

                    ' The ini file is not deleted here, because the started process receives its
                    ' path and may read it after this method returns.
                    Dim iniFilename = GetTempFilename("ini")
                    ini.SaveTo(iniFilename)

                    ' Read executable location
                    Dim executableFile = Path.Combine(NewsDbCoreShared.GetLocalNewsCMSAppPath(MyriadDatabase.FileLocations.ProfileName), $"MyriadNewsPost{sendToLocation.Settings.Name}.exe")

                    ' This path, under the local files directory's News\CMSApp folder, is the one
                    ' actually started below.
                    Dim executableFileLocal = Path.Combine(GetMyriadLocalFilesDirectory(SharedSettings.ProfileName, MyriadVersionEnum.MyriadPlayout6), "News", "CMSApp", $"MyriadNewsPost{sendToLocation.Settings.Name}.exe")

                    ' Configure start params.

                    Dim startParams = ""

                    ' The ini path is attached under the /params switch. When debugging is on,
                    ' /debug is appended.
                    startParams = ModGeneral.AddStringSection2(startParams, "/params", iniFilename, "=", False, " ")

                    If ___BRDebug.DebugEnabled = True Then startParams += " /debug"

                    ' Run executable
                    Try
                        ' The result is True when Process.Start returns a process object.
                        ' Disposing it only releases the handle; the started process keeps
                        ' running.
                        Dim startedProcess = Process.Start(executableFileLocal, startParams)
                        Dim result = startedProcess IsNot Nothing
                        startedProcess?.Dispose()

                        ___BRDebug.ExitMethod2(DebugMode.News, $"Result:{result}")

                        Return New BooleanResult(result)

                    Catch ex As Exception
                        ' A start failure, such as a missing executable, is reported through
                        ' ReportError. Its message is returned together with the exception.
                        Dim failMessage = ReportError(NewsResources.RunningTheSendToCMSApplicationErrorText, ex, True)
                        ___BRDebug.ExitMethod2(DebugMode.News, "Process.Start failed")
                        Return New BooleanResult(False, ex) With {
                            .FailMessage = failMessage}
                    End Try


            End Select

            ' This point is reached for any file type other than CMS, and the type is included in
            ' the message.
            ___BRDebug.ExitMethod2(DebugMode.News, String.Format(NewsResources.TypeOfSendToLocationIsNotSupportedErrorText, sendToLocation.FileType))
            Return New BooleanResult(False, String.Format(NewsResources.TypeOfSendToLocationIsNotSupportedErrorText, sendToLocation.FileType))

        End Function

        ''' <summary>
        ''' Returns the CMSPublish.ico bytes from the news folder for a CMS location. An unknown
        ''' location id returns an error message. A missing icon, or any other file type, returns an
        ''' empty array with a FileNotFoundException.
        ''' </summary>
        Public Async Function ReadSendToLocationImageAsync(sendToLocationId As Integer) As Task(Of ObjectResult(Of Byte())) Implements GaldeLio.MyriadDatabaseCore6.News.Database.INewsDatabase.ReadSendToLocationImageAsync

            ' The null-conditional handles settings that have no location list, which then count
            ' as not found.
            Dim sendToLocation = Me.DatabaseSettings.SendToLocations?.Where(Function(x) x.Id = sendToLocationId).FirstOrDefault

            If sendToLocation Is Nothing Then
                Await Task.CompletedTask
                Return New ObjectResult(Of Byte())(NewsResources.SendToLocationCouldNotBeFoundErrorText, Nothing)
            End If

            Select Case sendToLocation.FileType

                Case SendToLocation.SendToFileTypeEnum.CMS

                    Dim imageFilePath = Path.Combine(Me.FileLocations.News, "CMSPublish.ico")

                    If File.Exists(imageFilePath) = False Then
                        Return New ObjectResult(Of Byte())(Array.Empty(Of Byte), New FileNotFoundException)
                    End If

                    Dim imageBytes = File.ReadAllBytes(imageFilePath)

                    Return New ObjectResult(Of Byte())(imageBytes)

                Case Else
                    Return New ObjectResult(Of Byte())(Array.Empty(Of Byte), New FileNotFoundException)

            End Select

        End Function

#End Region

        ''' <summary>
        ''' Lists the distinct computer names recorded in EditHistory in alphabetical order. Any
        ''' exception is caught and returned inside the result, so callers check the result instead
        ''' of catching.
        ''' </summary>
        Public Async Function ReadNewsLocationNames() As Task(Of ObjectResult(Of List(Of String))) Implements GaldeLio.MyriadDatabaseCore6.News.Database.INewsDatabase.ReadNewsLocationNames

            Dim locations = New List(Of String)

            Try

                Using databaseConnection = Await Me.GetNewDbConnectionAsync()

                    Using databaseCommand = New SqlClient.SqlCommand("SELECT DISTINCT [ComputerName] AS Location FROM [EditHistory] ORDER BY [ComputerName]", databaseConnection)

                        ' The reader is opened through a retrying helper, given the arguments 5
                        ' and 250, before any exception reaches the catch below.
                        Using dataReader = Await databaseCommand.ExecuteReaderRetryAsync(5, 250)

                            While Await dataReader.ReadAsync

                                ' A null ComputerName is added as Nothing instead of being
                                ' skipped.
                                locations.Add(DatabaseMethods.SafeItem(Of String)(dataReader, "Location", Nothing))

                            End While

                        End Using

                    End Using

                End Using

                Return New ObjectResult(Of List(Of String))(locations)

            Catch ex As Exception
                Return New ObjectResult(Of List(Of String))(ex)

            End Try

        End Function

    End Class

End Namespace
