Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadDatabaseCore6.OCP.Outputs
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6

Imports GaldeLio.MyriadOCP6d.OCP
Imports GaldeLio.MyriadOCP6d.Outputs

Public Module OCPFN

    Friend Const CryptoPassword As String = "<crypto-password>"
    Friend Const CryptoSalt As String = "<crypto-salt>"
    Friend Const CryptoInitVector As String = "<crypto-init-vector>"
    Friend Const CryptoKeySize As Integer = 256
    Friend Const CryptoIterations As Integer = 2

    ''' <summary>
    ''' Compares 2 log items to see if they are (basically) equal - minimal checks for performance
    ''' </summary>
    ''' <param name="logItem1">The first log item to compare</param>
    ''' <param name="logItem2">The second log item to compare</param>
    ''' <param name="checkForTimingChange">Whether or not to check for a timing change on the item</param>
    ''' <returns></returns>
    Public Function LogItemIsEqual(logItem1 As Formats.OcpLogItem, logItem2 As Formats.OcpLogItem, checkForTimingChange As Boolean) As Boolean

        If logItem1 Is Nothing AndAlso logItem2 Is Nothing Then Return False
        If logItem1 Is Nothing Then Return False
        If logItem2 Is Nothing Then Return False

        With logItem1

            If .ItemType <> logItem2.ItemType Then Return False
            If .Reference <> logItem2.Reference Then Return False
            If StrComp(.ItemTitle, logItem2.ItemTitle, CompareMethod.Text) <> 0 Then Return False
            If .ItemTitleId <> logItem2.ItemTitleId Then Return False
            If .Artists.Count <> logItem2.Artists.Count Then Return False
            If .ArtistNames <> logItem2.ArtistNames Then Return False

            If checkForTimingChange Then
                ' Scheduled and estimated lengths must match exactly. Only the estimated start
                ' time below gets a tolerance.
                If .ScheduledLength <> logItem2.ScheduledLength Then Return False
                If .EstimatedLength <> logItem2.EstimatedLength Then Return False
            End If

            If .MediaId <> logItem2.MediaId Then Return False

            ' The full media item is compared only when both items carry one and both total
            ' lengths are non-negative. Otherwise media content is judged by MediaId alone.
            If .MediaItem IsNot Nothing And logItem2.MediaItem IsNot Nothing Then
                If .MediaItem.TotalLengthBaseValue >= TimeSpan.Zero AndAlso logItem2.MediaItem.TotalLengthBaseValue >= TimeSpan.Zero Then
                    If .MediaItem.LastModifiedDateTimeBaseValue <> logItem2.MediaItem.LastModifiedDateTimeBaseValue Then Return False
                    ' Serialising both media items to JSON and comparing the text catches any
                    ' change in a serialised property that the individual field checks would miss.
                    ' This is the costliest check, so it runs only after the cheaper ones have
                    ' passed.
                    If Newtonsoft.Json.JsonConvert.SerializeObject(logItem1.MediaItem) <> Newtonsoft.Json.JsonConvert.SerializeObject(logItem2.MediaItem) Then Return False
                End If
            End If

            'Key identifiers
            If .ItemReference <> logItem2.ItemReference Then Return False
            If .ExtSchedulerReference <> logItem2.ExtSchedulerReference Then Return False
            If .ItemNumber <> logItem2.ItemNumber Then Return False

            'Scheduling
            If .ActualEndType <> logItem2.ActualEndType Then Return False
            If .ScheduledEndType <> logItem2.ScheduledEndType Then Return False
            If .ActualEndType <> logItem2.ActualEndType Then Return False

            ' Category and release year are checked whenever both media items exist, even when the
            ' length condition above skipped the JSON comparison.
            If .MediaItem IsNot Nothing AndAlso logItem2.MediaItem IsNot Nothing Then
                If .MediaItem.CategoryNumber <> logItem2.MediaItem.CategoryNumber Then Return False
                If .MediaItem.FirstReleaseYear <> logItem2.MediaItem.FirstReleaseYear Then Return False
            End If

            'Timing fields where the rest don't change
            If checkForTimingChange Then
                ' A drift of up to one second in either direction still counts as equal. Starts of
                ' 10:00:00.4 and 10:00:01.2 differ by 0.8s and pass; a difference of 1.5s returns
                ' False.
                If (logItem1.GetBaseEstimatedStartDateTimeUtc - logItem2.GetBaseEstimatedStartDateTimeUtc).Duration() > TimeSpan.FromSeconds(1) Then Return False
            End If

            'Notes
            If .HasNotes <> logItem2.HasNotes Then Return False
            ' Notes are compared by hash code, not by reference, so equality depends on how the
            ' note type implements GetHashCode.
            Dim noteIDs1 As List(Of Integer) = (From n In .Notes Select hashCode = n.GetHashCode()).ToList()
            Dim noteIDs2 As List(Of Integer) = (From n In logItem2.Notes Select hashCode = n.GetHashCode()).ToList()
            If noteIDs1.Count <> noteIDs2.Count Then Return False

            ' Sorting both lists makes the comparison ignore note order while still counting
            ' duplicates. Lists [7, 3] and [3, 7] match, but [3, 3] and [3, 7] do not.
            If noteIDs1.Count > 0 Then
                'Sort both lists and check each index
                noteIDs1.Sort()
                noteIDs2.Sort()

                For i As Integer = 0 To noteIDs1.Count - 1
                    If noteIDs1(i) <> noteIDs2(i) Then Return False
                Next
            End If

        End With

        Return True

    End Function

    ''' <summary>
    ''' Makes the passed string safe for use in XML tags and attributes
    ''' </summary>
    ''' <param name="source">The string to make safe</param>
    ''' <returns>The modified string, which is now XML safe</returns>
    ''' <remarks></remarks>
    Public Function XmlEncode(source As String) As String

        Dim temp As String

        ' The ampersand must be replaced first. If it were replaced later, the "&" inside entities
        ' such as "&lt;" would be encoded again, giving "&amp;lt;". A Nothing source throws here,
        ' because Replace is called on it.
        temp = source.Replace("&", "&amp;")
        temp = temp.Replace("""", "&quot;")
        temp = temp.Replace("'", "&apos;")
        temp = temp.Replace("<", "&lt;")
        temp = temp.Replace(">", "&gt;")

        Return temp

    End Function

    ''' <summary>
    ''' The duplicate checks are case-insensitive because both sides are lowercased. With checkPath
    ''' False, "C:\a\x.mp3" and "D:\b\X.MP3" count as the same file, so the second is not added. A
    ''' Nothing list or a blank file name leaves the list unchanged.
    ''' </summary>
    Public Sub OcpAddFileToList(ByRef files As List(Of String), file As String, checkPath As Boolean)
        'Adds passed file to list of files, if it isn't already in list
        'If checkPath is true, checks path only, otherwise checks file name only

        If files Is Nothing OrElse String.IsNullOrWhiteSpace(file) Then Exit Sub

        For Each f As String In files
            If checkPath Then
                ' With checkPath True, the whole strings are compared, so the same file reached
                ' through two different path spellings is added twice.
                If f.ToLower() = file.ToLower() Then Exit Sub
            Else
                If IO.Path.GetFileName(f).ToLower() = IO.Path.GetFileName(file).ToLower() Then Exit Sub
            End If
        Next

        files.Add(file)
    End Sub

    ''' <summary>
    ''' Gets an output instance from the DataReader (to allow reading all output types in
    ''' a single routine, without having to open 2 readers)
    ''' </summary>
    ''' <param name="reader">The open SqlDataReader to read the output from</param>
    ''' <returns>The output read from the DataReader</returns>
    ''' <remarks></remarks>
    Private Function GetOutputFromDataReader(reader As SqlClient.SqlDataReader) As OcpOutputBase

        Dim res As OcpOutputBase = Nothing

        ' Rows whose OutputType value is not a member of OutputTypeEnum are skipped, and the
        ' function returns Nothing. Callers drop Nothing results, so unknown output types never
        ' reach the output lists.
        If System.Enum.IsDefined(GetType(OutputTypeEnum), reader("OutputType")) Then
            Dim outputType As OutputTypeEnum = reader("OutputType")

            ' Each branch builds the concrete output and replaces a missing settings object with a
            ' default one of the matching type. Callers can therefore rely on Settings being set
            ' for every output returned. A defined enum value with no branch leaves res as
            ' Nothing.
            Select Case outputType
                Case OutputTypeEnum.DAB
                    Dim output As New DABOutput() With {
                            .Settings = OcpShared.GetOutputSettingsFromDataReader(reader, outputType)
                    }
                    If output.Settings Is Nothing Then output.Settings = New GaldeLio.MyriadDatabaseCore6.OCP.Outputs.DABOutputSettings()
                    ' Val parses the column value as a Double, which is then narrowed to the
                    ' OutputIndex property type.
                    output.OutputIndex = Val(reader("OutputIndex"))

                    res = output


                Case OutputTypeEnum.DABify
                    Dim output As New DABifyOutput() With {
                            .Settings = OcpShared.GetOutputSettingsFromDataReader(reader, outputType)
                    }
                    If output.Settings Is Nothing Then output.Settings = New GaldeLio.MyriadDatabaseCore6.OCP.Outputs.DABifyOutputSettings()
                    output.OutputIndex = Val(reader("OutputIndex"))

                    res = output


                Case OutputTypeEnum.ArqivaDAB
                    ' The If() fallback here does the same job as the separate Nothing checks in
                    ' the other branches.
                    Dim output As New ArqivaDABOutput() With {
                        .Settings = If(OcpShared.GetOutputSettingsFromDataReader(reader, outputType), New ArqivaDABOutputSettings()),
                        .OutputIndex = Val(reader("OutputIndex"))
                    }

                    res = output

                Case OutputTypeEnum.FileFtp
                    Dim output As New FileFtpOutput() With {
                        .Settings = OcpShared.GetOutputSettingsFromDataReader(reader, outputType)
                    }
                    If output.Settings Is Nothing Then output.Settings = New FileFtpOutputSettings()
                    output.OutputIndex = Val(reader("OutputIndex"))

                    res = output

                Case OutputTypeEnum.Http
                    Dim output As New HttpOutput() With {
                        .Settings = OcpShared.GetOutputSettingsFromDataReader(reader, outputType)
                    }
                    If output.Settings Is Nothing Then output.Settings = New HttpOutputSettings()
                    output.OutputIndex = Val(reader("OutputIndex"))

                    res = output

                Case OutputTypeEnum.GaldeLio
                    Dim output As New GaldeLioOutput() With {
                        .Settings = OcpShared.GetOutputSettingsFromDataReader(reader, outputType)
                    }
                    If output.Settings Is Nothing Then output.Settings = New GaldeLio.MyriadDatabaseCore6.OCP.Outputs.GaldeLioOutputSettings()
                    output.OutputIndex = Val(reader("OutputIndex"))

                    res = output

                Case OutputTypeEnum.IpSerial
                    Dim output As New IpSerialOutput() With {
                       .Settings = OcpShared.GetOutputSettingsFromDataReader(reader, outputType)
                    }

                    If output.Settings Is Nothing Then output.Settings = New IpSerialOutputSettings()
                    output.OutputIndex = Val(reader("OutputIndex"))

                    res = output

            End Select

            ' Reference is filled in once, here, for whichever branch produced an output.
            If res IsNot Nothing Then
                res.Reference = Val(reader("Reference"))
            End If

        End If

        Return res

    End Function

    ''' <summary>
    ''' Gets the correct icon for the given output
    ''' </summary>
    ''' <param name="output">Output to return the icon for</param>
    ''' <returns>The icon for that output</returns>
    Public Function GetOutputIcon(output As OcpOutputBase, window As Window) As Media.ImageSource
        Dim iconImage As Media.ImageSource = Nothing

        'If custom icon in custom outputs directory with same name as custom output, use it!
        Try
            If Not String.IsNullOrWhiteSpace(output.Settings.OutputTypeReference) Then
                ' The custom icon must be a .ico file in a CustomOutputs folder next to the
                ' executing assembly, named after the output's OutputTypeReference. For example, a
                ' reference "MyFeed" looks for CustomOutputs\MyFeed.ico.
                Dim iconFileName As String = IO.Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location), "CustomOutputs", output.Settings.OutputTypeReference + ".ico")

                If IO.File.Exists(iconFileName) Then
                    Dim bImage As New Media.Imaging.BitmapImage()
                    bImage.BeginInit()
                    ' OnLoad reads the whole file during EndInit. The image therefore stays valid
                    ' after the stream is released and does not hold the file open.
                    bImage.CacheOption = Media.Imaging.BitmapCacheOption.OnLoad
                    bImage.UriSource = New Uri(iconFileName)
                    bImage.EndInit()
                    iconImage = bImage
                End If
            End If
        Catch ex As Exception
            'Ignore and display default icon
        End Try

        If iconImage Is Nothing Then
            Dim iconName As String = ""
            ' Each output type maps to a resource key that must be defined in a resource
            ' dictionary reachable from the window. A type not listed leaves the key empty, and
            ' FindResource throws when no resource matches the key.
            Select Case output.OutputType
                Case OutputTypeEnum.Http
                    iconName = "HttpIcon"
                Case OutputTypeEnum.IpSerial
                    iconName = "IpSerialIcon"
                Case OutputTypeEnum.DAB
                    iconName = "DABIcon"
                Case OutputTypeEnum.DABify
                    iconName = "DABifyIcon"
                Case OutputTypeEnum.ArqivaDAB
                    iconName = "ArqivaDABIcon"
                Case OutputTypeEnum.FileFtp
                    iconName = "FileFtpIcon"
                Case OutputTypeEnum.GaldeLio
                    iconName = "BroadcastDotRadioIcon"
            End Select
            iconImage = DirectCast(window.FindResource(iconName), Media.ImageSource)
        End If

        Return iconImage
    End Function


    ''' <summary>
    ''' Converts OCP tags that arrive HTML-entity-encoded (&amp;lt; &amp;gt;) or URL-encoded (%3C
    ''' %3E) back into literal angle brackets. Opening and closing forms are each handled
    ''' separately. For example, "&amp;lt;OCP:Title&amp;gt;" becomes "&lt;OCP:Title&gt;".
    ''' </summary>
    Public Function UnescapeOcpTags(sourceText As String) As String
        sourceText = ReplaceHTMLTags(sourceText, "&lt;OCP", "&gt;", "<OCP", ">")
        sourceText = ReplaceHTMLTags(sourceText, "%3COCP", "%3E", "<OCP", ">")
        sourceText = ReplaceHTMLTags(sourceText, "&lt;/OCP", "&gt;", "</OCP", ">")
        sourceText = ReplaceHTMLTags(sourceText, "%3C/OCP", "%3E", "</OCP", ">")
        Return sourceText
    End Function

    Public Function ReplaceHTMLTags(strSource As String, strTagStart As String, strTagEnd As String, strTagStartReplacement As String, strTagEndReplacement As String) As String
        'Loop through each instance of strTagStart in strSource. If there's not a corresponding strTagEnd then
        'ignore it. If there is a corresponding end tag then remove the start tag and end tag, replacing
        ' them with strTagStartReplacement and strTagEndreplacement
        Dim lStart As Long
        Dim lEnd As Long

        ' Comparing with "" using > is true only for non-empty strings, and VB treats Nothing as
        ' empty here. An empty start or end marker therefore returns the source unchanged instead
        ' of looping forever.
        If strTagStart > "" And strTagEnd > "" Then
            Do
                ' InStr positions are 1-based, and CompareMethod.Text makes the match
                ' case-insensitive. Because lStart starts at 0, the first search begins at
                ' character 1. Each later search resumes one character past the previous match in
                ' the already rewritten string.
                lStart = InStr(lStart + 1, strSource, strTagStart, CompareMethod.Text)
                If lStart > 0 Then
                    ' The end marker is the first one at or after the start marker, so text
                    ' between a start marker and the next end marker is kept as the tag body.
                    lEnd = InStr(lStart, strSource, strTagEnd, CompareMethod.Text)
                    If lEnd > 0 Then
                        ' Rebuilds the string as text before the start marker, the new start, the
                        ' tag body, the new end, and the text after the old end marker. Tracing
                        ' "x&lt;OCPa&gt;y": lStart=2, and the body begins at 2+7=9. lEnd=10, so
                        ' the body length is 10-9=1 ("a"). The result is "x<OCPa>y".
                        strSource = CStr(Left$(strSource, lStart - 1)) & strTagStartReplacement & CStr(Mid$(strSource, lStart + Len(strTagStart), lEnd - (lStart + Len(strTagStart)))) & strTagEndReplacement & CStr(Mid$(strSource, lEnd + Len(strTagEnd)))
                    End If
                End If
            Loop While lStart <> 0 And lEnd <> 0
        End If
        ReplaceHTMLTags = strSource
    End Function

    ''' <summary>
    ''' Reads all outputs for the linked station from the database
    ''' </summary>
    ''' <returns>Collection of Output instances</returns>
    Public Async Function ReadOutputsAsync(stationId As Integer, myriadDatabase As MyriadDatabase) As Task(Of List(Of OcpOutputBase))
        BRDebug.EnterMethod()
        Dim outputs As List(Of OcpOutputBase) = New List(Of OcpOutputBase)()

        Try
            Using cn As System.Data.SqlClient.SqlConnection = Await myriadDatabase.GetNewDbConnectionAsync(False)
                outputs = Await OCPFN.ReadOutputsAsync(cn, stationId)
            End Using
        Catch ex As Exception
            BRDebug.AppendException(ex)
            Throw
        End Try

        BRDebug.ExitMethod()
        Return outputs
    End Function

    ''' <summary>
    ''' Reads the station settings and associated outputs from the database for the given station, to the given OCPStation instance
    ''' </summary>
    ''' <returns>True if successful, False otherwise</returns>
    Public Async Function ReadOcpStationAsync(database As MyriadDatabase, id As Integer, forceStandardMode As Boolean, silentMode As Boolean) As Task(Of OCPStation)
        Dim res As OCPStation = Nothing

        Try
            Using cn As System.Data.SqlClient.SqlConnection = Await database.GetNewDbConnectionAsync(False)
                res = Await OCPFN.ReadOcpStationAsync(cn, database, id, forceStandardMode, silentMode)
            End Using
        Catch ex As Exception
            ' Connection failures are reported and turned into a Nothing result, so callers of
            ' this overload never see an exception from it.
            BRDebug.ReportError(My.Resources.OCPResources.OpeningConnectionToDatabaseToReadOCPStationErrorText, ex, silentMode, False)
            res = Nothing
        End Try

        Return res

    End Function


    ''' <summary>
    ''' Returns Nothing for disabled or training stations, and also when any step fails. Failures
    ''' are reported through ReportError, honouring silentMode. The outputs are read through a fresh
    ''' connection from the database, not through the cn passed in.
    ''' </summary>
    Public Async Function ReadOcpStationAsync(cn As System.Data.SqlClient.SqlConnection, database As MyriadDatabase, id As Integer, forceStandardMode As Boolean, silentMode As Boolean) As Task(Of OCPStation)

        BRDebug.EnterMethod($"StationID: {id}")
        Dim station As OCPStation = Nothing
        ' Assigning Nothing to a Boolean gives False. It is set again to False below for eligible
        ' stations.
        Dim readInProgress As Boolean = Nothing

        Try

            Try

                Dim stationInfo As StationInfo = Await database.ReadStationInfoAsync(id, silentMode)

                If stationInfo.IsEnabled AndAlso Not stationInfo.IsTrainingStation Then
                    readInProgress = False

                    Dim stationEnablerCodeInfo As StationEnablerCodeInfo = Await database.ReadStationEnablerCodeAsync(id, True, False, True)
                    If stationEnablerCodeInfo IsNot Nothing Then

                        ' This flag, passed to the OCPStation constructor, is True only when the
                        ' enabler code grants OcpPro and standard mode is not forced. If no
                        ' enabler code info is found, it stays False.
                        readInProgress = stationEnablerCodeInfo.OcpPro AndAlso Not forceStandardMode
                        BRDebug.Append($"Enabled Features: '{stationEnablerCodeInfo?.AvailableFeaturesLine}'")
                        Console.Write(String.Format(My.Resources.DatabaseResources.EnabledFeaturesForStationValueColonText, id))
                        Console.ForegroundColor = ConsoleColor.Green
                        Console.WriteLine("{0}", stationEnablerCodeInfo.AvailableFeaturesLine)
                        Console.ResetColor()
                    End If

                    station = New OCPStation(database, id, readInProgress) With {
                            .StationInfo = stationInfo
                        }
                End If

                If station IsNot Nothing Then

                    With station

                        Dim outputs As List(Of OcpOutputBase) = Nothing

                        'Retrieve OCPSettings record for this station
                        .Settings = Await database.OcpStorage.ReadStationSettingsAsync(.StationId)

                        ' A station with no stored settings gets defaults whose StationReference
                        ' is built from its id. Station 12 gets "StationId12".
                        If .Settings Is Nothing Then
                            .Settings = New OCPStationSettings() With {
                                .StationReference = $"StationId{station.StationId}"
                            }
                        End If

                        ' Instant update is read from a registry DWORD under the station's key. A
                        ' missing value defaults to 0, and any non-zero value enables it.
                        .Settings.InstantUpdateIsEnabled = ReadDWord(HiveConstants.HKEY_LOCAL_MACHINE, $"SOFTWARE\GaldeLio\OCPv5\Station{station.StationId}", "InstantUpdate", 0) <> 0

                        'Copy the BRApiKey from the OCPSettings to the StationDB if it doesn't have one already - for old databases that didn't have the BRApiKey field in the StationDB
                        If String.IsNullOrWhiteSpace(stationInfo.BRApiKey) Then
                            ' Copies the stored key into the station info and writes it back only
                            ' when the station info lacks one and the settings hold a non-empty
                            ' key.
                            If .Settings.BroadcastDotRadioAPIKey > "" Then
                                stationInfo.BRApiKey = .Settings.BroadcastDotRadioAPIKey
                                database.WriteStationInfo(stationInfo)
                            End If
                        End If

                        'Done after Settings object is read
                        outputs = Await OCPFN.ReadOutputsAsync(stationId:=id, myriadDatabase:=database)

                        For Each item As OcpOutputBase In outputs
                            ' Station is set before AddOutput, so the output already refers to its
                            ' station when it is added.
                            item.Station = station

                            Dim outputAddError As String = Nothing
                            ' A failure to add one output is reported and printed in red on the
                            ' console. The loop then continues, so the remaining outputs are still
                            ' added.
                            Try
                                .AddOutput(item)
                            Catch ex As Exception
                                BRDebug.ReportError($"adding the {item.Settings?.OutputTypeReference} output {item.DestinationText}", ex, True)
                                outputAddError = String.Format(My.Resources.OCPResources.OutputCouldNotBeAddedBecauseErrorText, item.Settings.OutputTypeReference, item.DestinationText, vbCrLf, ex.Message)
                            End Try
                            If outputAddError > "" Then
                                Console.ForegroundColor = ConsoleColor.Red
                                Console.WriteLine($"{outputAddError}")
                                Console.ResetColor()
                            End If

                        Next

                    End With

                End If

            Catch ex As Exception
                ' This inner handler covers failures after the connection is available, such as
                ' reading station info, settings or outputs. It returns Nothing straight away,
                ' skipping ExitMethod.
                BRDebug.ReportError(My.Resources.OCPResources.ReadingOCPStationFromDatabaseErrorText, ex, silentMode)
                Return Nothing
            End Try

        Catch ex As Exception
            BRDebug.ReportError(My.Resources.OCPResources.OpeningCommandOnDatabaseToReadOCPStationErrorText, ex, silentMode)
            station = Nothing
        End Try

        BRDebug.ExitMethod()
        Return station
    End Function

    ''' <summary>
    ''' Reads all outputs for the linked station from the given database connection
    ''' </summary>
    ''' <param name="connection">Open database connection to read from</param>
    ''' <returns>Collection of Output instances</returns>
    Public Async Function ReadOutputsAsync(connection As System.Data.SqlClient.SqlConnection, stationId As Integer) As Task(Of List(Of OcpOutputBase))
        BRDebug.EnterMethod()
        Dim outputs As List(Of OcpOutputBase) = New List(Of OcpOutputBase)()

        Try
            ' The station id is passed as a SQL parameter rather than concatenated into the query
            ' text.
            Const sql As String = "SELECT * FROM [OcpOutputs] WHERE [StationId] = @StationId"
            Using cmd As New SqlClient.SqlCommand(sql, connection)
                cmd.Parameters.AddWithValue("@StationId", stationId)
                Using reader As SqlClient.SqlDataReader = Await DatabaseMethods.ExecuteReaderRetryAsync(cmd, 5, 250)
                    While Await reader.ReadAsync()
                        ' Rows that produce no output, because their type is unknown or unhandled,
                        ' are skipped without an error.
                        Dim output As OcpOutputBase = OCPFN.GetOutputFromDataReader(reader)
                        If output IsNot Nothing Then
                            outputs.Add(output)
                        End If
                    End While
                End Using
            End Using
        Catch ex As Exception
            BRDebug.AppendException(ex)
            Throw
        End Try

        BRDebug.ExitMethod()
        Return outputs
    End Function

    ''' <summary>
    ''' Reads the output including output settings from the database for the given reference number
    ''' </summary>
    ''' <param name="reference">The reference of the output to read</param>
    ''' <returns>The output instance, or nothing on error</returns>
    Public Async Function ReadOutputAsync(reference As Integer, myriadDatabase As MyriadDatabase) As Task(Of OcpOutputBase)
        Dim res As OcpOutputBase = Nothing

        Using cn As System.Data.SqlClient.SqlConnection = Await myriadDatabase.GetNewDbConnectionAsync(False)

            Const sql As String = "SELECT * FROM [OcpOutputs] WHERE [Reference] = @Reference"
            Using cmd As New SqlClient.SqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@Reference", reference)
                Using reader As SqlClient.SqlDataReader = Await DatabaseMethods.ExecuteReaderRetryAsync(cmd, 5, 250)
                    If Await reader.ReadAsync() Then
                        res = GetOutputFromDataReader(reader)
                    End If
                End Using
            End Using
        End Using

        Return res
    End Function

    ''' <summary>True for an address in the private ranges 10.x, 172.16-31.x and 192.168.x (IPv4, or IPv4 mapped to IPv6).</summary>
    Friend Function IsPrivateNetworkAddress(ip As Net.IPAddress) As Boolean
        Dim b = ip.MapToIPv4().GetAddressBytes()
        Return b(0) = 10 OrElse (b(0) = 172 AndAlso b(1) >= 16 AndAlso b(1) <= 31) OrElse (b(0) = 192 AndAlso b(1) = 168)
    End Function

End Module
