' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' log, media, schedule and SmartInfo members part 005's hub core calls. The station log keeps its
' items in memory (see MyriadLog); the media ranges, images and schedule elements read here are the
' ones the media library and schedule storage keep (an imported image file is copied beside the
' item's audio and kept as its image; a normalisation's gain is worked out from the item's levels);
' what the log's SQL notifications would read from SQL Server reads as nothing here; the AI voice
' dictionaries, phrase collections and prompts written are kept per log in memory and read back.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadLog

        Private _AiReplacementWords As New List(Of AiVoiceReplacementWordPair)
        Private _AiPhrases As AiVoiceLinkPhrasesCollection
        Private ReadOnly _AiSystemPrompts As New List(Of MPDSystemPrompt)
        Private ReadOnly _BulkChanges As New List(Of LogBulkChangeManager.BulkChangeManagerReasonEnum)

        ''' <summary>True while an automatic scheduling run writes the log (never here).</summary>
        Public ReadOnly Property AutoScheduleActive As Boolean

        Public Sub BeginBulkChange(reason As LogBulkChangeManager.BulkChangeManagerReasonEnum)
            SyncLock _BulkChanges
                _BulkChanges.Add(reason)
            End SyncLock
        End Sub

        Public Sub FinishBulkChange(reason As LogBulkChangeManager.BulkChangeManagerReasonEnum)
            SyncLock _BulkChanges
                _BulkChanges.Remove(reason)
            End SyncLock
        End Sub

        ''' <summary>Nothing is left running for the log to stop.</summary>
        Public Sub Shutdown()
        End Sub

        ''' <summary>The sequence of the first position of the hour the time falls in.</summary>
        Public Shared Function GetSequenceWithHourStartIndex(hourUtc As Date) As LogItemSequence
            Return New LogItemSequence(CLng(hourUtc.ToString("yyyyMMddHH", Globalization.CultureInfo.InvariantCulture)))
        End Function

        ''' <summary>The query a SQL notification on the log's hours between the two sequences would watch.</summary>
        Public Shared Function GetSqlNotificationParams(startSequence As LogItemSequence, endSequence As LogItemSequence, stationId As Integer?) As SqlNotification.NotificationParams
            Return New SqlNotification.NotificationParams("SELECT [LastModifiedDateUtc] FROM dbo.[{LOG}] WHERE [SequenceBase]>=@Start AND [SequenceBase]<=@End",
                New List(Of SqlNotification.NotificationParameter) From {
                    New SqlNotification.NotificationParameter("@Start", startSequence?.SequenceBase),
                    New SqlNotification.NotificationParameter("@End", endSequence?.SequenceBase)})
        End Function

        ''' <summary>The query with the station's log table named in place of {LOG}.</summary>
        Public Function ProcessSqlString(sql As String) As String
            Return If(sql, "").Replace("{LOG}", "Log" & StationId.ToString(Globalization.CultureInfo.InvariantCulture))
        End Function

        Public Function ReadItem(reference As Integer, additionalInfo As LogItemAdditionalInfoEnum) As LogItem
            Return ReadItems(New LogItemSequence(0), New LogItemSequence(Long.MaxValue), additionalInfo).FirstOrDefault(Function(i) i.Reference = reference)
        End Function

        Public Function ReadAiVoiceReplacementWordsDictionary() As AiVoiceReplacementWordsDictionaryResult
            Return New AiVoiceReplacementWordsDictionaryResult With {.Success = True, .Result = _AiReplacementWords.ToList}
        End Function

        Public Function WriteAiVoiceReplacementWordsDictionary(dictionary As List(Of AiVoiceReplacementWordPair)) As BooleanResult
            _AiReplacementWords = If(dictionary, New List(Of AiVoiceReplacementWordPair)).ToList
            Return New BooleanResult(True)
        End Function

        Public Function ReadOrCreateAiVoicePhraseCollection() As AiVoiceLinkPhrasesCollection
            If _AiPhrases Is Nothing Then _AiPhrases = New AiVoiceLinkPhrasesCollection
            Return _AiPhrases
        End Function

        Public Function WriteAiVoicePhraseCollectionToFile(item As AiVoiceLinkPhrasesCollection) As BooleanResult
            _AiPhrases = item
            Return New BooleanResult(item IsNot Nothing)
        End Function

        Public Function WriteAiSystemPromptToFile(prompt As MPDSystemPrompt) As BooleanResult
            If prompt Is Nothing Then Return New BooleanResult(False)
            SyncLock _AiSystemPrompts
                _AiSystemPrompts.RemoveAll(Function(p) String.Equals(p.Name, prompt.Name, StringComparison.OrdinalIgnoreCase))
                _AiSystemPrompts.Add(prompt)
            End SyncLock
            Return New BooleanResult(True)
        End Function

        ''' <summary>The tags a voice link's script may use: none are defined here.</summary>
        Public Shared Function GetAvailableAiVoiceLinkTags() As AvailableAiVoiceLinkTags
            Return New AvailableAiVoiceLinkTags
        End Function

        Partial Public Class AiVoiceReplacementWordsDictionaryResult
            Public Property Result As List(Of AiVoiceReplacementWordPair)

            Public Sub New()
            End Sub

            Public Sub New(errorMessage As String, ex As Exception)
                SetError(errorMessage, ex)
            End Sub
        End Class

    End Class

    Partial Public Class SqlNotification

        ''' <summary>A notification's query and its parameters.</summary>
        Public Class NotificationParams
            Public Property CommandString As String
            Public Property Params As List(Of NotificationParameter)

            Public Sub New(commandString As String, params As List(Of NotificationParameter))
                Me.CommandString = commandString
                Me.Params = If(params, New List(Of NotificationParameter))
            End Sub
        End Class

        Public Function SetupNotification(params As NotificationParams, Optional startNow As Boolean = True) As Boolean
            Return SetupNotification(params.CommandString, params.Params, startNow)
        End Function

    End Class

    Partial Public Class MyriadMedia

        ''' <summary>The range written for this database (WriteMediaRanges) that holds the id; Nothing when none does.</summary>
        Public Function ReadMediaRangeForId(mediaId As Integer) As GaldeLio.MyriadDatabaseCore6.MediaRange
            Return ReadMediaRangesAsync().Result.FirstOrDefault(Function(r) r.StartId <= mediaId AndAlso mediaId <= r.EndId)
        End Function

        ''' <summary>The gain in dB that brings the levels to the normalisation level, by its mode (none without levels).</summary>
        Public Shared Function GetCustomGainForLevels(normalisation As MediaRange.NormalisationSettings, levelsSummary As LevelsSummaryInfo) As Single?
            If levelsSummary Is Nothing Then Return Nothing
            Return levelsSummary.GetGainTodB(normalisation.LeveldB, normalisation.Mode)
        End Function

        ''' <summary>Keeps a copy of the file, beside the item's audio, as the item's image at the place (1-based; a place past the last adds it after the last).</summary>
        Public Function ImportImageForMediaItem(mediaId As Integer, fileName As String, imageNumber As Integer, silentMode As Boolean) As BooleanResult
            Dim item = StoredItem(mediaId)
            If item Is Nothing OrElse imageNumber < 1 Then Return New BooleanResult(False, $"Media item {mediaId} has no image {imageNumber}")
            Dim location = IO.Path.Combine(item.MediaFilesPath, $"{mediaId:000000}-{imageNumber}{IO.Path.GetExtension(fileName)}")
            IO.File.Copy(fileName, location, True)
            Dim image As New MediaImage With {.Location = location}
            If imageNumber <= item.ImageLocations.Count Then item.ImageLocations(imageNumber - 1) = image Else item.ImageLocations.Add(image)
            Touch(mediaId)
            Return New BooleanResult(True)
        End Function

        ''' <summary>The item's image at the place (1-based), or a failed result when there is none.</summary>
        Public Function ReadItemImage(mediaId As Integer, imageNumber As Integer) As ObjectResult(Of GaldeLio.MyriadMediaEngineCore6.MediaImage)
            Dim images = ReadItemImages(mediaId, True)
            If imageNumber < 1 OrElse imageNumber > images.Count Then Return New ObjectResult(Of GaldeLio.MyriadMediaEngineCore6.MediaImage)(Nothing, "Image not found")
            Return New ObjectResult(Of GaldeLio.MyriadMediaEngineCore6.MediaImage)(images(imageNumber - 1))
        End Function

        ''' <summary>The items with ids in the range, as the media library holds them.</summary>
        Public Function ReadItemsRangeAsync(firstMediaId As Integer, lastMediaId As Integer, stationId As Integer, attributesStationId As Integer, populateMissingSequences As Boolean, additionalInfo As MediaItemAdditionalInfoEnum, extraInfo As Object, silentMode As Boolean) As Task(Of List(Of MediaItem))
            Return ReadItemsAsync(Enumerable.Range(firstMediaId, Math.Max(0, lastMediaId - firstMediaId + 1)), stationId, False, additionalInfo).ContinueWith(Function(t) If(t.Result?.Result, New List(Of MediaItem)))
        End Function

        ''' <summary>The ids of the items with the external reference (but the one to ignore).</summary>
        Public Function ReadMediaIdsByExternalReferenceAsync(externalReference As String, ignoreMediaId As Integer?, silentMode As Boolean) As Task(Of List(Of Integer))
            Return Task.FromResult(AllItems.Where(Function(i) String.Equals(i.ExternalReference, externalReference, StringComparison.OrdinalIgnoreCase) AndAlso i.MediaId <> ignoreMediaId.GetValueOrDefault(-1)).Select(Function(i) i.MediaId).ToList)
        End Function

        ''' <summary>Sets the item's external reference; False when there is no item.</summary>
        Public Function SetItemExternalReferenceAsync(mediaId As Integer, externalReference As String, silentMode As Boolean) As Task(Of Boolean)
            Dim item = StoredItem(mediaId)
            If item Is Nothing Then Return Task.FromResult(False)
            item.ExternalReference = If(externalReference, "")
            Touch(mediaId)
            Return Task.FromResult(True)
        End Function

        Public Function GetSuggestedUniqueExternalReferenceAsync(item As Object) As Task(Of String)
            Return Task.FromResult("")
        End Function

    End Class

    Partial Public Class ScheduleStorage

        ''' <summary>How many elements of the type the station has that are not deleted.</summary>
        Public Async Function ReadNumberEnabledScheduledElementsAsync(elementType As Schedule.Storage.ScheduleElementTypeEnum, stationId As Integer) As Task(Of IntegerResult)
            Return New IntegerResult((Await ReadScheduleElementsAsync(elementType, stationId, False, Nothing, True)).Count)
        End Function

        ''' <summary>The clock's attributes come from the station's, of which none are stored here.</summary>
        Public Sub PopulateClockWithAttributes(clock As Schedule.Clock, attributesStationId As Integer)
        End Sub

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Schedule

    Partial Public Class Storage
        Public Enum ScheduleElementTypeEnum
            Clock = 0
            ClockAssignment = 1
            ClockAssignmentSet = ClockAssignment
            Rule = 2
            StationRules = Rule
            StationRule = Rule
        End Enum
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.SmartInfo

    Partial Public Class SmartInfoEngine

        Public Sub New()
        End Sub

        ''' <summary>An engine for the station, reading the database with its SmartInfo settings.</summary>
        Public Sub New(stationId As Integer, database As MyriadDatabase, familyStationId As Integer, settings As SmartInfoSettings, remoteMode As Boolean, silentMode As Boolean)
            Me.StationId = stationId
            Me.FamilyStationId = familyStationId
        End Sub

        ''' <summary>Whether item information is downloaded from the internet (never here).</summary>
        Public ReadOnly Property DownloadItemInformation As Boolean
        Public Property SongfactsFactType As Integer
        Public Property SmartInfo As SmartInfoItem

        ''' <summary>No SmartInfo source is reachable: nothing is known about the item.</summary>
        Public Function ReadMediaItemInfoAsync(item As Object, params As ReadSmartInfoParams, download As Boolean, silentMode As Boolean) As Task(Of SmartInfoItem)
            Return Task.FromResult(Of SmartInfoItem)(Nothing)
        End Function

        Public Function DisplayLogItemAsync(stationId As Integer, item As LogItem, params As ReadSmartInfoParams, download As Boolean, silentMode As Boolean) As Task(Of SmartInfoItem)
            Return Task.FromResult(Of SmartInfoItem)(Nothing)
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.SmartInfo

    Partial Public Class SmartInfoItem
        ''' <summary>Which of the item's artists the information is shown for.</summary>
        Public Property SelectedArtistIndex As Integer
    End Class

End Namespace
