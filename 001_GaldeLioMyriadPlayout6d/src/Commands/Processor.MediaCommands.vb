' Runs media commands, each given as a verb plus a positional string array, against the media
' database reached through My.Application.MyriadDatabase.Media. The verb is matched
' case-insensitively to MediaCommandTypeEnum. Element 0 is always resolved to a station id, and
' then one Select branch checks its own parameter count, parses and validates the media ids, and
' makes one database call. Async database calls are awaited synchronously, so the caller blocks
' until the operation ends. Every outcome is returned as a PerformResult holding a result kind, an
' optional message and, for queries, a value.
Imports System.IO
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands

Namespace Commands
Partial Public Class Processor
    Inherits ProcessorBase


    Public Overrides Function HandleMediaCommand(objectVerb As String, parametersArray() As String) As PerformResult
        Const MethodName As String = NameOf(HandleMediaCommand)
        ' Calls to ExitMethod below use this same name, so each logged outcome can be matched to
        ' this entry.
        EnterMethod(MethodName)

        If String.IsNullOrWhiteSpace(objectVerb) Then
            ExitMethod(MethodName, "failed, no Verb")
            Return New PerformResult(PerformResult.ResultEnum.NoVerbFailure, MyriadPlayoutCore6.My.Resources.CommandResources.NoVerbText)
        End If

        ' The Boolean returned by TryParse is ignored. When the verb matches no member,
        ' commandType keeps the enum's zero value and the Select below runs with that value.
        Dim commandType As New MediaCommandTypeEnum
        [Enum].TryParse(objectVerb, True, commandType)

        'Notes: parameters: stationid, mediaid, filepath
        Dim myMedia As MyriadMedia = My.Application.MyriadDatabase.Media

        ' This shared check only guarantees element 0, so each branch below checks its own minimum
        ' count before reading higher indexes.
        If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then 'stationname
            ExitMethod(MethodName, "failed, no parameters")
            Return New PerformResult(PerformResult.ResultEnum.NeedsParamsFailure, Localisation.My.Resources.GeneralResources.NoParametersText)
        End If

        ' The station is resolved before the verb is known, so every branch, including Exists and
        ' IsInUse, passes element 0 through GetStationId.
        Dim stationId As Integer = GetStationId(parametersArray(0), True)

        Select Case commandType
            Case MediaCommandTypeEnum.ImportFile
                ' Count <= 2 rejects arrays shorter than three elements: station, media id and
                ' file path.
                If parametersArray.Count <= 2 Then
                    ExitMethod(MethodName, "failed, missing parameters")
                    Return New PerformResult(PerformResult.ResultEnum.NeedsParamsFailure, MyriadDatabaseCore6.My.Resources.FavouritesResources.CmdParametersRequiredStationidMediaidFilenameText)
                End If
                ' Val reads the leading number and ignores trailing text, and CInt rounds it:
                ' "12abc" gives 12, "abc" gives 0, "3.6" gives 4. Non-numeric input therefore
                ' reaches IsMediaIdValid as 0.
                Dim mediaId As Integer = CInt(Val(parametersArray(1)))

                If Not myMedia.IsMediaIdValid(mediaId) Then
                    ExitMethod(MethodName, "failed, invalid mediaId")
                    Return New PerformResult(PerformResult.ResultEnum.InvalidFailure, MyriadMediaEngineCore6.My.Resources.MediaResources.InvalidMediaIdText)
                End If

                ' Only the import branch catches exceptions and turns them into a Failure result
                ' with the exception message. In the other branches, exceptions propagate to the
                ' caller.
                Try
                    Dim filePath As String = parametersArray(2)

                    ' The extension is lower-cased, so ".ZIP" and ".zip" both take the
                    ' transport-file route. A path with no extension gives "" and is imported as a
                    ' media file.
                    Dim extension As String = Path.GetExtension(filePath).ToLower
                    If extension = ".zip" Then
                        Dim params As New MyriadMedia.ImportTransportFileParams
                        ' GetAwaiter.GetResult blocks the thread and rethrows the task's own
                        ' exception rather than an AggregateException, so the Catch below sees the
                        ' original message.
                        Dim result = myMedia.ImportTransportFileAsync(mediaId, filePath, params, True).GetAwaiter.GetResult
                        ExitMethod(MethodName, "result: " & result.ToString)
                        ' FailureReason is passed as the message on success as well as failure.
                        Return New PerformResult(If(result.Success, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failure), result.FailureReason)
                    Else
                        Dim params As New MyriadMedia.ImportMediaFileParams
                        Dim result = myMedia.ImportMediaFileAsync(mediaId, filePath, params, True).GetAwaiter.GetResult
                        ExitMethod(MethodName, "result: " & result.ToString)
                        Return New PerformResult(If(result.Success, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failure), result.FailureReason)
                    End If
                Catch ex As Exception
                    ' Any exception from the path, the parameter objects or the import ends here,
                    ' with no partial-success result.
                    ExitMethod(MethodName, "failed: " & ex.Message)
                    Return New PerformResult(PerformResult.ResultEnum.Failure, ex.Message)
                End Try

            Case MediaCommandTypeEnum.DeleteMedia
                ' Delete needs only the station and media id, so two elements are enough.
                If parametersArray.Count <= 1 Then
                    ExitMethod(MethodName, "failed, missing parameters")
                    Return New PerformResult(PerformResult.ResultEnum.NeedsParamsFailure, MyriadDatabaseCore6.My.Resources.FavouritesResources.CmdParametersRequiredStationidMediaidText)
                End If
                Dim mediaId As Integer = CInt(Val(parametersArray(1)))

                If Not myMedia.IsMediaIdValid(mediaId) Then
                    ExitMethod(MethodName, "failed, invalid mediaId")
                    Return New PerformResult(PerformResult.ResultEnum.InvalidFailure, MyriadMediaEngineCore6.My.Resources.MediaResources.InvalidMediaIdText)
                End If

                Dim result As Boolean = myMedia.DeleteItemAsync(mediaId, Nothing, True).GetAwaiter.GetResult
                ExitMethod(MethodName, "result: " & result.ToString)
                Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failure))

            Case MediaCommandTypeEnum.ReadNote
                ' ReadNote needs three elements: station, media id and note type name.
                If parametersArray.Count <= 2 Then
                    ExitMethod(MethodName, "failed, missing parameters")
                    Return New PerformResult(PerformResult.ResultEnum.NeedsParamsFailure, MyriadPlayoutCore6.My.Resources.CommandResources.ParametersRequiredStationidMediaidNotetypeText)
                End If
                Dim mediaId As Integer = CInt(Val(parametersArray(1)))

                If Not myMedia.IsMediaIdValid(mediaId) Then
                    ExitMethod(MethodName, "failed, invalid mediaId")
                    Return New PerformResult(PerformResult.ResultEnum.InvalidFailure, MyriadMediaEngineCore6.My.Resources.MediaResources.InvalidMediaIdText)
                End If

                ' Requesting the Notes additional info loads item.Notes, which
                ' GetFirstAvailableNote searches below. This read is scoped to the resolved
                ' station id.
                Dim item = myMedia.ReadItem(mediaId, stationId, MediaItemAdditionalInfoEnum.Notes, False, True)
                If item Is Nothing Then
                    ExitMethod(MethodName, "failed, no media item")
                    Return New PerformResult(PerformResult.ResultEnum.InvalidFailure, MyriadDatabaseCore6.My.Resources.DatabaseResources.MediaItemNotFoundText)
                End If

                Dim noteType As New NoteType.NotesTypeEnum
                ' As with the verb, an unrecognised note type name leaves the enum at its zero
                ' value, and the lookup runs with that type.
                [Enum].TryParse(parametersArray(2), True, noteType)

                ' The note is chosen as available at the current UTC time. When none is, notes is
                ' Nothing and the command still reports Success, with a Nothing value.
                Dim notes As String = item?.GetFirstAvailableNote(noteType, Date.UtcNow)?.Notes
                ExitMethod(MethodName, "result: " & notes)

                ' The message is empty and the note text is returned as the result value.
                Return New PerformResult(PerformResult.ResultEnum.Success, "", notes)

            Case MediaCommandTypeEnum.WriteFirstNote
                ' Four elements are required: station, media id, note type and note text.
                If parametersArray.Count <= 3 Then
                    ExitMethod(MethodName, "failed, missing parameters")
                    Return New PerformResult(PerformResult.ResultEnum.NeedsParamsFailure, MyriadPlayoutCore6.My.Resources.CommandResources.ParametersRequiredStationidMediaidNotetypeNotetextText)
                End If
                Dim mediaId As Integer = CInt(Val(parametersArray(1)))

                If Not myMedia.IsMediaIdValid(mediaId) Then
                    ExitMethod(MethodName, "failed, invalid mediaId")
                    Return New PerformResult(PerformResult.ResultEnum.InvalidFailure, MyriadMediaEngineCore6.My.Resources.MediaResources.InvalidMediaIdText)
                End If

                Dim item = myMedia.ReadItem(mediaId, stationId, MediaItemAdditionalInfoEnum.Notes, False, True)
                If item Is Nothing Then
                    ExitMethod(MethodName, "failed, no media item")
                    Return New PerformResult(PerformResult.ResultEnum.InvalidFailure, MyriadDatabaseCore6.My.Resources.DatabaseResources.MediaItemNotFoundText)
                End If

                ' A blank title is replaced with a default text before the write, so the item is
                ' saved with a non-blank title.
                If String.IsNullOrWhiteSpace(item.ItemTitle) Then
                    item.ItemTitle = MyriadPlayoutCore6.My.Resources.CommandInfoResources.MediaWriteFirstNoteDefaultTitleText
                End If

                Dim noteType As New NoteType.NotesTypeEnum
                [Enum].TryParse(parametersArray(2), True, noteType)

                ' The existing first available note of this type is removed first, so the write
                ' replaces that note rather than adding a second one.
                Dim noteToDelete = item.GetFirstAvailableNote(noteType)
                If noteToDelete IsNot Nothing Then
                    item.Notes.Remove(noteToDelete)
                End If

                Dim notes As String = parametersArray(3)
                ' Blank or whitespace note text creates no new note, so the command then only
                ' deletes the existing note of that type.
                If Not String.IsNullOrWhiteSpace(notes) Then
                    Dim note As New MediaNote(notes, noteType)
                    item.Notes.Insert(0, note)
                End If

                ' Only the Notes additional info is written, with no extra write flags.
                Dim result = myMedia.WriteItem(item, MediaItemAdditionalInfoEnum.Notes, MyriadMedia.WriteMediaItemFlags.None)
                ExitMethod(MethodName, "result: " & result)

                ' A write that fails is reported as a failure. The result is also passed through as
                ' the value.
                Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failure), "", result)

            ' Move and Copy share validation: both the source id in element 1 and the destination
            ' id in element 2 must be valid before either operation runs.
            Case MediaCommandTypeEnum.MoveItem, MediaCommandTypeEnum.CopyItem
                If parametersArray.Count <= 2 Then
                    ExitMethod(MethodName, "failed, missing parameters")
                    Return New PerformResult(PerformResult.ResultEnum.NeedsParamsFailure, MyriadPlayoutCore6.My.Resources.CommandResources.ParametersRequiredStationidSourcemediaidDestmediaidText)
                End If
                Dim sourceMediaId As Integer = CInt(Val(parametersArray(1)))

                If Not myMedia.IsMediaIdValid(sourceMediaId) Then
                    ExitMethod(MethodName, "failed, invalid mediaId")
                    Return New PerformResult(PerformResult.ResultEnum.InvalidFailure, MyriadPlayoutCore6.My.Resources.CommandResources.InvalidSourcemediaidText)
                End If

                Dim destMediaId As Integer = CInt(Val(parametersArray(2)))

                If Not myMedia.IsMediaIdValid(destMediaId) Then
                    ExitMethod(MethodName, "failed, invalid mediaId")
                    Return New PerformResult(PerformResult.ResultEnum.InvalidFailure, MyriadPlayoutCore6.My.Resources.CommandResources.InvalidDestmediaidText)
                End If

                Dim result As Boolean
                ' The inner Select chooses the operation. Both calls take the same arguments and
                ' return a Boolean.
                Select Case commandType
                    Case MediaCommandTypeEnum.MoveItem
                        result = myMedia.MoveItemAsync(sourceMediaId, destMediaId, Nothing, True).GetAwaiter.GetResult
                    Case MediaCommandTypeEnum.CopyItem
                        result = myMedia.CopyItemAsync(sourceMediaId, destMediaId, Nothing, True).GetAwaiter.GetResult
                End Select

                ExitMethod(MethodName, "result: " & result.ToString)
                Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failure))

            Case MediaCommandTypeEnum.NextToPlay
                ' NextToPlay needs three elements: station, media id and a 1-based item number.
                If parametersArray.Count <= 2 Then
                    ExitMethod(MethodName, "failed, missing parameters")
                    Return New PerformResult(PerformResult.ResultEnum.NeedsParamsFailure, MyriadPlayoutCore6.My.Resources.CommandResources.ParametersRequiredStationidMediaIdItemNumberText)
                End If
                Dim mediaId As Integer = CInt(Val(parametersArray(1)))

                If Not myMedia.IsMediaIdValid(mediaId) Then
                    ExitMethod(MethodName, "failed, invalid mediaId")
                    Return New PerformResult(PerformResult.ResultEnum.InvalidFailure, MyriadMediaEngineCore6.My.Resources.MediaResources.InvalidMediaIdText)
                End If

                ' This overload reads the item without the station id or additional-info flags,
                ' which is enough to get RelatedMediaItems and ContentType.
                Dim item = myMedia.ReadItem(mediaId, True)
                If item Is Nothing Then
                    ExitMethod(MethodName, "failed, no media item")
                    Return New PerformResult(PerformResult.ResultEnum.InvalidFailure, MyriadDatabaseCore6.My.Resources.DatabaseResources.MediaItemNotFoundText)
                End If

                Dim itemNumber As Integer = CInt(Val(parametersArray(2)))
                ' The item number is checked against the related item count before the content
                ' type is checked. An item that is not a rotating list can therefore still fail
                ' here first with the item-number message.
                If Not ModGeneral.IsInRange(itemNumber, 1, item.RelatedMediaItems.Count) Then
                    ExitMethod(MethodName, "failed, invalid itemNumber")
                    Return New PerformResult(PerformResult.ResultEnum.InvalidFailure, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.MediaItemNumberMustBeFrom1To0Text, item.RelatedMediaItems.Count))
                End If

                If item.ContentType <> MediaItem.MediaContentTypeEnum.RotatingList Then
                    ExitMethod(MethodName, "failed, media item is not a rotating list")
                    Return New PerformResult(PerformResult.ResultEnum.InvalidFailure, MyriadPlayoutCore6.My.Resources.CommandResources.MediaItemNotRotatingListText)
                End If

                ' The caller's 1-based number becomes a 0-based index, so item 3 of a five-item
                ' list is written as index 2.
                Dim result As BooleanResult = myMedia.WriteMediaListItemNextToPlayAsync(mediaId, itemNumber - 1).GetAwaiter.GetResult
                ' On failure, FailOrExceptionMessage is returned as the message, and this path
                ' returns without calling ExitMethod.
                If CommonMethods.IsSuccess(result) Then
                    ExitMethod(MethodName, "success")
                    Return New PerformResult(PerformResult.ResultEnum.Success)
                Else
                    Return New PerformResult(PerformResult.ResultEnum.Failure, result.FailOrExceptionMessage)
                End If

            ' Element 0, already used above for the station lookup, is read here as the media id.
            Case MediaCommandTypeEnum.Exists, MediaCommandTypeEnum.IsInUse
                If parametersArray.Count < 1 Then
                    ExitMethod(MethodName, "failed, missing mediaId")
                    Return New PerformResult(PerformResult.ResultEnum.NeedsParamsFailure, MyriadPlayoutCore6.My.Resources.CommandResources.ParametersRequiredMediaIdText)
                End If
                Dim mediaId As Integer = CInt(Val(parametersArray(0)))

                If Not myMedia.IsMediaIdValid(mediaId) Then
                    ExitMethod(MethodName, "failed, invalid mediaId")
                    Return New PerformResult(PerformResult.ResultEnum.InvalidFailure, MyriadMediaEngineCore6.My.Resources.MediaResources.InvalidMediaIdText)
                End If

                ' The same id is passed as both bounds, so the query covers exactly that one id. A
                ' Nothing list is reported as an invalid media id.
                Dim idList As List(Of Integer) = myMedia.ReadIdsInUse(mediaId, mediaId, False, True)
                If idList Is Nothing Then
                    ExitMethod(MethodName, "failed, invalid mediaId")
                    Return New PerformResult(PerformResult.ResultEnum.InvalidFailure, MyriadMediaEngineCore6.My.Resources.MediaResources.InvalidMediaIdText)
                End If

                Dim result As Boolean
                ' Both verbs compute the same value: whether the returned list holds any ids.
                Select Case commandType
                    Case MediaCommandTypeEnum.Exists
                        result = idList.Count > 0
                    Case MediaCommandTypeEnum.IsInUse
                        result = idList.Count > 0
                End Select

                ExitMethod(MethodName, "result: " & result.ToString)
                ' The query itself reports Success whether or not ids were found. The answer is
                ' carried only in the Boolean value.
                Return New PerformResult(PerformResult.ResultEnum.Success, "", result)

            ' Verbs that parsed to a member with no branch here end up in this case, and the raw
            ' verb text is put into the error message.
            Case Else
                ExitMethod(MethodName, "failed, unknown command")
                Return New PerformResult(PerformResult.ResultEnum.UnknownCommandFailure,
                                             String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.InvalidVerbColonText, objectVerb))
        End Select
    End Function

End Class
End Namespace
