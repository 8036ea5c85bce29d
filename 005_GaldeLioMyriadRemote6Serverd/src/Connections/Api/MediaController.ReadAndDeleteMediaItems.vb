Imports System.Web.Http
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.ActiveDirectory
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6.SharedCode
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.Directory6
Imports Swashbuckle.Swagger.Annotations
Imports System.Xml.Serialization
Imports GaldeLio.Localisation

Namespace Connections.Api

    Partial Public Class MediaController
        Inherits System.Web.Http.ApiController

        '!DOC Method to delete a media item loaded in Myriad.
        '!DOC If successful, a True result is returned, otherwise a False with a 
        '!DOC FailMessage property listing the error.
        '!DOC You must supply either a valid Media ID or an external reference
        '!DOC which can be resolved to a Media ID.
        <HttpPost,
         Authorize, MyriadDatabaseCore6.Connections.AuthorizeByApiKey(NeedsWritePermission:=True, AllowAccessViaUserToken:=True)>
        Async Function DeleteMediaItem(Optional mediaId As Integer = 0, Optional extRef As String = Nothing) As Task(Of BooleanResult)    '!!DOC

            DebugTimeEnter(DebugMode.Debug, $"MediaId: {mediaId}, ExtRef: {extRef}")
            ' The counter is keyed by the endpoint name, giving one RESTCount entry per method.
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", $"DeleteMediaItem")

            Dim db As MyriadDatabase = RemoteEditEngine.Current.InternalMyriadDatabase

            ''Look up the media ID if necessary
            If mediaId = 0 AndAlso extRef > "" Then mediaId = db.Media.FindMediaIdByExternalReference(extRef, True)

            ' A zero ID here means neither a Media ID nor a resolvable external reference was
            ' given. A supplied Media ID always wins, because the lookup above runs only when it
            ' is zero. A Nothing extRef compares as empty in Visual Basic, so it never triggers a
            ' lookup.
            If mediaId = 0 Then
                DebugTimeLeave(DebugMode.Debug, "No Media ID supplied, or external reference could not be resolved")
                Return New BooleanResult() With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoMediaIdSuppliedOrExternalReferenceCouldNotBeResolvedText}
            End If

            ' When the caller's identity is not a ClaimsIdentity, this whole block is skipped. No
            ' user is then checked or handed to the delete task.
            Dim claimsIdentity As System.Security.Claims.ClaimsIdentity = TryCast(Me.User.Identity, System.Security.Claims.ClaimsIdentity)
            If claimsIdentity IsNot Nothing Then

                ' Basic user check
                Dim validatedUser As UserValidatedByToken = AuthorizedOpenApiConnections.GetValidatedUserInfo(claimsIdentity)
                Dim user = validatedUser?.User?.GetAsMyriadUser

                ' The null-conditional chain yields Nothing if either the validated token info or
                ' its user is missing. Both cases are reported as not authenticated.
                If user Is Nothing Then
                    Return New BooleanResult() With {.FailMessage = Localisation.My.Resources.GeneralResources.UserNotAuthenticatedText}
                End If

                ' Check permission to delete media items (straight delete, little else to go on)
                If Not user.IsSystemAccount AndAlso Not DbCoreShared.CanEditMediaItem(mediaId, user, True) Then
                    ' System accounts skip the per-item edit permission check. Every other user
                    ' must pass CanEditMediaItem for this specific media ID.
                    DebugTimeLeave(DebugMode.Debug, "No permission to dest media id")
                    Return New BooleanResult() With {.FailMessage = MyriadDatabaseCore6.My.Resources.RemoteResources.UserDoesNotHavePermissionToDeleteMediaItemText}
                End If

                ' Pass along this user for the next task...
                RemoteEditEngine.Current.CurrentTaskMyriadUser.Value = user

            End If

            ' CurrentTaskMyriadUser must be set before this call, because it is how the acting
            ' user reaches the delete task.
            Dim delResult As Boolean = Await db.Media.DeleteItemAsync(mediaId, Nothing, True)
            ' The user is cleared once the delete completes, so it is not carried into later work
            ' on the same context.
            RemoteEditEngine.Current.CurrentTaskMyriadUser.Value = Nothing

            DebugTimeLeave(DebugMode.Debug, $"Result: {delResult}")
            Return New BooleanResult(delResult)

        End Function


        ''' <summary>
        ''' Reads a Media Object instance from Myriad Playout. It is identified by it's program ID or "extRef". If both are 
        ''' supplied, then the program ID is used.  The voice talent object supplied is nested within the media item.
        ''' The media item is populated with standard information and extras as requested
        ''' </summary>
        <HttpGet,
         Authorize, MyriadDatabaseCore6.Connections.AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
        Public Async Function ReadMediaItem(Optional mediaId As Integer = 0, Optional extRef As String = Nothing,
                                      Optional stationId As Integer = 0, Optional additionalInfo As MediaItemAdditionalInfoEnum = Nothing, Optional extraInfo As MediaItemExtraInfoEnum = Nothing) As Task(Of ObjectResult(Of MediaItem))

            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", $"ReadMediaItem")

            Dim db As MyriadDatabase = RemoteEditEngine.Current.InternalMyriadDatabase

            ''Look up the media ID if necessary
            If mediaId = 0 AndAlso extRef > "" Then mediaId = db.Media.FindMediaIdByExternalReference(extRef, True)

            ' Unlike the range reads, the station ID goes to GetStationAttributesId even when it
            ' is zero or negative.
            Dim attrId As Integer = db.GetStationAttributesId(stationId)
            ' If the external reference did not resolve, a zero Media ID is still passed through
            ' here. This method does no zero check of its own, unlike DeleteMediaItem.
            Dim result As ObjectResult(Of MediaItem) = Await db.Media.ReadItemAsync(mediaId, stationId, attrId, additionalInfo, extraInfo, True)

            Return result

        End Function


        ''' <summary>
        ''' Reads several Media Object instances from Myriad. The object is identified by the program ID of the first item (for now). 
        ''' They voice talent object is nested within the media item. Media items are returned as a basic list of media items
        ''' which may include some linked information but is not permitted to refer to Myriad internal code, so is opaque to the 
        ''' client application and may be different from that of the actual media item.
        ''' </summary>
        ''' <remarks>This method has been deprecated, use only <see cref="ReadMediaItemsRangeWithExtraInfo"></see></remarks>
        <HttpGet,
         Authorize, MyriadDatabaseCore6.Connections.AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
        Public Async Function ReadMediaItems(<System.Web.Http.FromUri> mediaIds As List(Of Integer),
                                       stationId As Integer, additionalInfo As MediaItemAdditionalInfoEnum) As Task(Of ObjectResult(Of MediaItems))

            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", $"ReadMediaItems")

            ' This is the deprecated list read. It has no extraInfo parameter and reads exactly
            ' the IDs given, rather than a range.
            Dim result As ObjectResult(Of MediaItems) =
                Await RemoteEditEngine.Current.InternalMyriadDatabase.Media.ReadItemsAsync(mediaIds, stationId, False,
                                                                                 additionalInfo)

            Return result

        End Function


        ''' <summary>
        ''' Reads several Media Object instances from Myriad. The object is identified by the program ID of the first item (for now). 
        ''' They voice talent object is nested within the media item. Media items are returned as a basic list of media items
        ''' which may include some linked information but is not permitted to refer to Myriad internal code, so is opaque to the 
        ''' client application and may be different from that of the actual media item.
        ''' </summary>
        <HttpGet,
         Authorize, MyriadDatabaseCore6.Connections.AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
        Public Async Function ReadMediaItemsRange(firstMediaId As Integer, lastMediaId As Integer, stationId As Integer, additionalInfo As MediaItemAdditionalInfoEnum) As Task(Of ObjectResult(Of MediaItems))

            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", $"ReadMediaItemsRange")

            ' A station ID of zero or less is passed through as the attributes ID without a
            ' lookup. For example, 0 gives 0 and -1 gives -1. Only positive IDs are resolved
            ' through GetStationAttributesId.
            Dim attrId As Integer = If(stationId <= 0, stationId, RemoteEditEngine.Current.InternalMyriadDatabase.GetStationAttributesId(stationId))
            ' This call is identical to ReadMediaItemsRangeWithExtraInfo except that extraInfo is
            ' passed as Nothing. Keep the two in step when changing either one.
            Dim mItems As MediaItems = Await RemoteEditEngine.Current.InternalMyriadDatabase.Media.ReadItemsRangeAsync(firstMediaId, lastMediaId, stationId,
                                                                                                      attrId,
                                                                                                      False, additionalInfo, Nothing,
                                                                                                      True)

            ' The items are always wrapped as a result here, since ReadItemsRangeAsync returns the
            ' items and not an ObjectResult.
            Return New ObjectResult(Of MediaItems)(mItems)


        End Function

        ''' <summary>
        ''' Reads several Media Object instances from Myriad. The object is identified by the program ID of the first item (for now). 
        ''' They voice talent object is nested within the media item. Media items are returned as a basic list of media items
        ''' which may include some linked information but is not permitted to refer to Myriad internal code, so is opaque to the 
        ''' client application and may be different from that of the actual media item.
        ''' </summary>
        <HttpGet,
         Authorize, MyriadDatabaseCore6.Connections.AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
        Public Async Function ReadMediaItemsRangeWithExtraInfo(firstMediaId As Integer, lastMediaId As Integer, stationId As Integer, additionalInfo As MediaItemAdditionalInfoEnum, extraInfo As MediaItemExtraInfoEnum) As Task(Of ObjectResult(Of MediaItems))

            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", $"ReadMediaItemsRangeWithExtraInfo")

            Dim attrId As Integer = If(stationId <= 0, stationId, RemoteEditEngine.Current.InternalMyriadDatabase.GetStationAttributesId(stationId))
            Dim mItems As MediaItems = Await RemoteEditEngine.Current.InternalMyriadDatabase.Media.ReadItemsRangeAsync(firstMediaId, lastMediaId, stationId,
                                                                                                      attrId,
                                                                                                      False, additionalInfo, extraInfo,
                                                                                                      True)

            Return New ObjectResult(Of MediaItems)(mItems)


        End Function

    End Class

End Namespace
