' Media-related members of the SignalR hub. Each public method finds the caller's RemoteConnection
' from the SignalR connection id and, except the artist-group upload, refreshes its
' message-received date. It then queries the Media layer of the connection's open database and
' wraps the outcome in a BooleanResult or ObjectResult. Exceptions become failed results instead
' of reaching the client. Image-data readers load whole files from the server's disk and return
' Nothing where a file is absent, while image-info readers strip directories from the returned
' locations through SanitiseMediaImage. The private mass-change guard reports failure by throwing
' InvalidOperationException rather than by returning a result.
Imports System.Data.SqlClient
Imports System.Reflection
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.DataLocations
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Media.MassChange
Imports GaldeLio.MyriadDatabaseCore6.Media.Moves
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IMediaSr

#Region "Media"

    ''' <summary>
    ''' Runs the preconditions in a fixed order: database open, station chosen, user logged in with
    ''' media permissions, params present, at least one id. The order matters because the later
    ''' checks and the permission loop dereference conn.MyriadUser.MyriadPermissions.MediaItems,
    ''' which is only known to be non-null once the earlier branches have passed. As a side effect
    ''' it rewrites params.MediaIds without duplicates, so the caller's params object is changed.
    ''' </summary>
    Private Sub CheckCanMassChangeMedia(conn As RemoteConnection, params As MassChangeMediaParams)
        If conn.MyriadDatabase Is Nothing Then
            Const text As String = "No DB open"
            ___BRDebug.Append(text)
            ' The debug log gets a short fixed text, while the client receives the localised
            ' resource message.
            Throw New InvalidOperationException(My.Resources.PlayoutStringResources.NoDatabaseOpenedText)
        ElseIf conn.StationId < 0 Then
            Dim text As String = My.Resources.DatabaseResources.NoStationSelectedText
            ___BRDebug.Append(text)
            Throw New InvalidOperationException(My.Resources.DatabaseResources.NoStationSelectedText)
        ElseIf conn.MyriadUser?.MyriadPermissions?.MediaItems Is Nothing Then
            Const text As String = "Not logged in"
            ___BRDebug.Append(text)
            Throw New InvalidOperationException(My.Resources.GeneralResources.NotLoggedInText)
        ElseIf params Is Nothing Then
            Const error1 As String = "No params supplied"
            ___BRDebug.ExitMethod(MethodBase.GetCurrentMethod, error1)
            Throw New InvalidOperationException(My.Resources.DatabaseResources.NoParamsSuppliedText)
        ElseIf params.MediaIds.Count = 0 Then
            Const text As String = "No Media Ids specified"
            ___BRDebug.Append(text)
            Throw New InvalidOperationException("No Media Ids specified")
        End If

        ' Make sure that there are no duplicate Ids in the list
        params.MediaIds = params.MediaIds.Distinct.ToList

        ' Check that the item is allowed to be added (i.e. check permissions)
        Dim allowedItems As New List(Of Integer)
        ' An id is allowed when it falls inside any write range, with both ends inclusive. Exit
        ' For stops at the first matching range, so an id covered by overlapping ranges such as
        ' 1-100 and 50-200 (id 75) is added only once. Together with the Distinct call above, this
        ' keeps allowedItems.Count directly comparable with params.MediaIds.Count.
        For Each mediaId In params.MediaIds
            For Each range In conn.MyriadUser.MyriadPermissions.MediaItems.WriteRanges
                If mediaId >= range.StartMediaId AndAlso mediaId <= range.EndMediaId Then
                    allowedItems.Add(mediaId)
                    Exit For
                End If
            Next
        Next

        ' A partial permission rejects the whole request rather than trimming it to the allowed
        ' ids. For example, with 5 distinct ids of which 3 are allowed, the message reports 2
        ' items, then lists every write range as "start - end" on its own line. When no ids are
        ' allowed, a shorter message is used.
        If allowedItems.Count = 0 Then
            Const text As String = "Doesn't have Write permissions for these Media"
            ___BRDebug.Append(text)
            Throw New InvalidOperationException(
                My.Resources.PlayoutStringResources.NoPermissionsToMassChangeAnyOfTheseItemsText)
        ElseIf allowedItems.Count < params.MediaIds.Count Then
            Const text As String = "Doesn't have Write permissions for these Media"
            ___BRDebug.Append(text)
            Dim message As New Text.StringBuilder(
                String.Format(My.Resources.PlayoutStringResources.NoPermissionsToMassChangeValueOfTheseItemsText,
                              params.MediaIds.Count - allowedItems.Count))
            message.AppendLine().AppendLine(
                My.Resources.PlayoutStringResources.CanChangeItemsInTheFollowingRangesColonText)
            message.AppendLine().AppendLine(
                Join(conn.MyriadUser.MyriadPermissions.MediaItems.WriteRanges.Select(Function(range) range.StartMediaId.ToInvariantString() & " - " & range.EndMediaId.ToInvariantString()).ToArray,
                     Environment.NewLine))
            Throw New InvalidOperationException(message.ToString)
        End If

        ' Check that there aren't any mass change tasks already underway
        For Each massChangeTask In RemoteEditEngine.Current.TaskManager.GetAllTasksOfType(Of MassChangeMyriadTask)
            ' Any running mass-change task that shares even one id with this request blocks it,
            ' and the message names that task's creator. For example, a running task on {10, 11}
            ' against a request for {11, 12} intersects at {11}, so the call throws. The check
            ' uses the deduplicated id list.
            Dim massChangeParams As MassChangeMyriadTask.MassChangeTaskParams = massChangeTask.Params
            Dim allocatedMatchingIds = massChangeParams.MassChangeParams.MediaIds.Intersect(params.MediaIds)
            If allocatedMatchingIds.Count > 0 Then
                Throw New InvalidOperationException(
                    String.Format(
                        My.Resources.PlayoutStringResources.MassChangeAlreadyUnderwayByUserValueMightConflictWithYourRequestText,
                        massChangeTask.CreatorLoginName))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Uploads any locally stale ArtistGroups to the Server
    ''' </summary>
    Public Function BackgroundUploadArtistGroups() As BooleanResult Implements IMediaSr.BackgroundUploadArtistGroups
        ' Unlike the other methods, this one passes True as the second lookup argument and does
        ' not call UpdateMessageReceivedDate. It builds a new MyriadPublicData over the
        ' connection's database on every call. A failure in either the lookup or the upload is
        ' returned as a failed BooleanResult carrying the exception.
        ___BRDebug.EnterMethod(MethodBase.GetCurrentMethod)
        Try
            Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId, True)
            Dim result As Boolean = (New MyriadDatabaseCore6.MyriadPublicData(conn.MyriadDatabase)).BackgroundUploadArtistGroups
            Return New BooleanResult(result)
        Catch ex As Exception
            ___BRDebug.ReportError(message:="couldn't find connection", ex:=ex)
            Return New BooleanResult(ex)
        Finally
            ___BRDebug.ExitMethod(MethodBase.GetCurrentMethod)
        End Try
    End Function

    ''' <summary>
    ''' Returns whether there are any future moves for the specified <paramref name="mediaId"/>
    ''' </summary>
    ''' <param name="mediaId"></param>
    ''' <returns></returns>
    Public Function ReadMediaItemHasFutureMoves(mediaId As Integer) As BooleanResult Implements IMediaSr.ReadMediaItemHasFutureMoves
        ___BRDebug.EnterMethod(MethodBase.GetCurrentMethod)
        Try
            Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            conn.UpdateMessageReceivedDate()

            ' Login is judged here by the Log permissions, not by MediaItems. The null-conditional
            ' chain turns a missing user or missing permissions into a NotLoggedIn fail message
            ' instead of a NullReferenceException.
            If conn.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                Const text As String = "Not logged in"
                ___BRDebug.Append(text)
                Return New BooleanResult With {.FailMessage = My.Resources.GeneralResources.NotLoggedInText}
            End If

            ' The database's BooleanResult is returned to the client unchanged.
            Return conn.MyriadDatabase.Media.ReadMediaItemHasFutureMoves(mediaId)
        Catch ex As Exception
            ' Here the text returned by ReportError becomes the fail message, whereas the sibling
            ' methods build the result from the exception alone.
            Dim reportMessage As String = ___BRDebug.ReportError(message:=
                                     "couldn't find the user connection to read media packets",
                                     ex:=ex)
            Return New BooleanResult(reportMessage, exception:=ex)
        Finally
            ___BRDebug.ExitMethod(MethodBase.GetCurrentMethod)
        End Try
    End Function

    ''' <summary>
    ''' Returns the data of the most recent Media Image of the specified type for the Media Item
    ''' </summary>
    ''' <param name="mediaId">Identifies the Media Item to read from</param>
    ''' <param name="imageType">The type of Image being read</param>
    ''' <returns>The data of the Image</returns>
    ''' <remarks></remarks>
    Public Function ReadMediaImage(mediaId As Integer,
                                   imageType As MediaImage.ImageTypeEnum) As ObjectResult(Of Byte()) Implements IMediaSr.ReadMediaImage
        ___BRDebug.EnterMethod(MethodBase.GetCurrentMethod)
        Try
            Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            conn.UpdateMessageReceivedDate()

            ' This overload always asks for image number 0 with an undefined location type, and
            ' only the image type varies. When CheckFileExists reports false, imageReturn stays
            ' Nothing and the result wraps Nothing. That is a successful result with no data, not
            ' a failure.
            Dim imageLocation As String = conn.MyriadDatabase.Media.GetMediaItemImageFilename(mediaId, LocationTypeEnum.Undefined, 0, imageType)
            Dim imageReturn As Byte() = Nothing
            If CheckFileExists(imageLocation) Then imageReturn = IO.File.ReadAllBytes(imageLocation)
            ___BRDebug.Append($"Result: {(imageReturn IsNot Nothing).ToString}")

            Dim result As New ObjectResult(Of Byte())(imageReturn)
            Return result
        Catch ex As Exception
            ___BRDebug.ReportError(message:=
                                       "couldn't find connection",
                                       ex:=ex)
            Return New ObjectResult(Of Byte())(ex)
        Finally
            ___BRDebug.ExitMethod(MethodBase.GetCurrentMethod)
        End Try
    End Function

    ''' <summary>
    ''' Returns the data of the specified Media Image for the Media Item
    ''' </summary>
    ''' <param name="params">The parameters for the Read operation</param>
    ''' <returns>The data of the Image</returns>
    Public Function ReadMediaImageWithParams(params As IMediaSr.ReadMediaImageParams) As ObjectResult(Of Byte()) Implements IMediaSr.ReadMediaImageWithParams
        ___BRDebug.EnterMethod(MethodBase.GetCurrentMethod)

        ' Null params are rejected before the Try block, so the Finally never runs on this path.
        ' For that reason ExitMethod is called explicitly here to keep the entry and exit logging
        ' paired.
        If params Is Nothing Then
            Const error1 As String = "No params provided"
            ___BRDebug.ExitMethod(MethodBase.GetCurrentMethod, error1)
            Return New ObjectResult(Of Byte()) With {
                        .FailMessage = My.Resources.DatabaseResources.NoParametersProvidedText
                    }
        End If

        Try
            Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            conn.UpdateMessageReceivedDate()

            ' This does the same file lookup as ReadMediaImage, except that the caller chooses the
            ' image number as well as the type.
            Dim imageLocation As String = conn.MyriadDatabase.Media.GetMediaItemImageFilename(params.MediaId, LocationTypeEnum.Undefined, params.ImageNumber, params.ImageType)
            Dim image As Byte() = Nothing
            If CheckFileExists(imageLocation) Then image = IO.File.ReadAllBytes(imageLocation)
            ___BRDebug.Append($"Result {(image IsNot Nothing).ToString}")

            Dim result As New ObjectResult(Of Byte())(image)
            Return result
        Catch ex As Exception
            ___BRDebug.ReportError(message:=
                "couldn't find connection",
                ex:=ex)
            Return New ObjectResult(Of Byte())(ex)
        Finally
            ___BRDebug.ExitMethod(MethodBase.GetCurrentMethod)
        End Try
    End Function

    ''' <summary>
    ''' Returns a List of the data of the most recent images of the specified type for the Media Item
    ''' </summary>
    ''' <param name="mediaId">Identifies the Media Item to read from</param>
    ''' <param name="imageType">The type of Image being read</param>
    ''' <returns>The data of the Images</returns>
    ''' <remarks></remarks>
    Public Function ReadMediaImages(mediaId As Integer,
                                    imageType As MediaImage.ImageTypeEnum) _
        As ObjectResult(Of List(Of Byte())) Implements IMediaSr.ReadMediaImages
        ___BRDebug.EnterMethod(MethodBase.GetCurrentMethod)
        Try
            Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            conn.UpdateMessageReceivedDate()

            ' One entry is produced per MediaImage record, in the order the database returns them,
            ' with Nothing where the file for the requested type is missing. This keeps each
            ' position matched to its record. ReadMediaImagesInfo calls ReadItemImages with the
            ' same arguments, so the two lists can be paired by index. If images is Nothing, the
            ' loop throws and the Catch turns that into a failed result.
            Dim images As List(Of MediaImage) = conn.MyriadDatabase.Media.ReadItemImages(mediaId, False)
            Dim imageDatas As New List(Of Byte())
            For Each image As MediaImage In images
                Dim location As String = image.GetLocation(imageType)
                If CheckFileExists(location) Then
                    imageDatas.Add(IO.File.ReadAllBytes(location))
                Else
                    imageDatas.Add(Nothing)
                End If
            Next
            ' imageDatas is always a list at this point, so the log shows its count.
            ___BRDebug.Append($"Result: {If(imageDatas Is Nothing, "null", imageDatas.Count.ToString)}")

            Dim result As New ObjectResult(Of List(Of Byte()))(imageDatas)
            Return result
        Catch ex As Exception
            ___BRDebug.ReportError(message:=
                                       "couldn't find connection",
                                       ex:=ex)
            Return New ObjectResult(Of List(Of Byte()))(ex)
        Finally
            ___BRDebug.ExitMethod(MethodBase.GetCurrentMethod)
        End Try
    End Function

    ''' <summary>
    ''' Returns the info of the most recent Media Image data of the specified type for the Media Item
    ''' </summary>
    ''' <param name="mediaId">Identifies the Media Item to read from</param>
    ''' <returns>The Image's Info</returns>
    Public Function ReadMediaImageInfo(mediaId As Integer, imageNumber As Integer) _
        As ObjectResult(Of MediaImage) Implements IMediaSr.ReadMediaImageInfo
        ___BRDebug.EnterMethod(MethodBase.GetCurrentMethod)
        Try
            Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            conn.UpdateMessageReceivedDate()

            ' The database's result object is passed through. Only a result that actually holds an
            ' image gets its locations reduced to file names, and a Nothing result is returned as
            ' it is.
            Dim result As ObjectResult(Of MediaImage) = conn.MyriadDatabase.Media.ReadItemImage(mediaId,
                                                                                                    imageNumber)

            If result?.Result IsNot Nothing Then
                ' Fix up the location
                SanitiseMediaImage(result.Result)
            End If
            Return result
        Catch ex As Exception
            ___BRDebug.ReportError(message:=
                                       "couldn't find connection",
                                       ex:=ex)
            Return New ObjectResult(Of MediaImage)(ex)
        Finally
            ___BRDebug.ExitMethod(MethodBase.GetCurrentMethod)
        End Try
    End Function

    ''' <summary>
    ''' Returns a List of the info of the most recent Media Image data of the specified type for the Media Item
    ''' </summary>
    ''' <param name="mediaId">Identifies the Media Item to read from</param>
    ''' <param name="firstOnly">Currently ignored</param>
    ''' <returns>The Image's Info</returns>
    Public Function ReadMediaImagesInfo(mediaId As Integer, firstOnly As Boolean) _
        As ObjectResult(Of List(Of MediaImage)) Implements IMediaSr.ReadMediaImagesInfo
        ___BRDebug.EnterMethod(MethodBase.GetCurrentMethod)
        Try
            Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            conn.UpdateMessageReceivedDate()

            ' The firstOnly parameter is never read, so False is always passed and every image
            ' record for the item is requested.
            Dim result As List(Of MediaImage) = conn.MyriadDatabase.Media.ReadItemImages(mediaId,
                                                                                         False)
            ___BRDebug.Append($"Result: {If(result Is Nothing, "null", result.Count.ToString)}")

            ' Each record is sanitised in place before being returned, so no full server path
            ' leaves this method.
            If result IsNot Nothing Then
                For Each image In result
                    ' Fix up the location
                    SanitiseMediaImage(image)
                Next
            End If
            ' result?.ToList hands back a new list, or Nothing when the database returned Nothing.
            ' In that case the ObjectResult wraps Nothing rather than reporting a failure.
            Return New ObjectResult(Of List(Of MediaImage))(result?.ToList)
        Catch ex As Exception
            ___BRDebug.ReportError(message:=
                                       "couldn't find connection",
                                       ex:=ex)
            Return New ObjectResult(Of List(Of MediaImage))(ex)
        Finally
            ___BRDebug.ExitMethod(MethodBase.GetCurrentMethod)
        End Try
    End Function

    ''' <summary>
    ''' Mutates the given MediaImage in place, reducing each of its three locations to a bare file
    ''' name. For example, folder\sub\pic.jpg becomes pic.jpg. In Visual Basic a string comparison
    ''' treats Nothing as equal to String.Empty, so the &gt; String.Empty tests skip both null and
    ''' empty locations and leave them untouched.
    ''' </summary>
    Private Sub SanitiseMediaImage(image As MediaImage)
        If image.Location > String.Empty Then
            ' Just return the locations as a filename
            image.Location = IO.Path.GetFileName(image.Location)
        End If
        If image.MediumThumbnailLocation > String.Empty Then
            ' Just return the locations as a filename
            image.MediumThumbnailLocation = IO.Path.GetFileName(image.MediumThumbnailLocation)
        End If
        If image.SmallThumbnailLocation > String.Empty Then
            ' Just return the locations as a filename
            image.SmallThumbnailLocation = IO.Path.GetFileName(image.SmallThumbnailLocation)
        End If
    End Sub

#End Region


End Class
