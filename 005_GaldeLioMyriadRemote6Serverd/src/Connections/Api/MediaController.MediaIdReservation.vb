' Adds three HTTP GET endpoints to the media API controller that manage media ID reservations:
' find the first free ID of an item type and optionally reserve it, reserve a given ID, and
' release a reservation. Each endpoint counts the call in shared metrics and resolves the caller
' from the claims identity. It checks edit permission unless the caller is a system account,
' stores the user on the engine's CurrentTaskMyriadUser slot, then calls the database's media
' reservation methods. Failures come back as result objects carrying a FailMessage rather than as
' thrown exceptions.
#If Not MONO Then
Imports System.Threading
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadMediaEngineCore6
Imports System.Security.Claims

Namespace Connections.Api
Partial Public Class MediaController
    Inherits ApiController

#Region "Methods"

    ''' <summary>
    ''' Finds the first available Media ID of the specified type and optionally reserves that item 
    ''' </summary>
    ''' <param name="itemType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <HttpGet>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=True, AllowAccessViaUserToken:=True)>
    Public Async Function FindFirstAvailableMediaIdByItemType(itemType As MediaItemTypes, Optional isSweeper As Boolean = False, Optional reserveItem As Boolean = False, Optional reservationTitle As String = Nothing, Optional reservationSeconds As Double = Nothing) As Task(Of IntegerResult)
        SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "FindFirstAvailableMediaIdByItemType")
        ' Declared outside the identity check so the reservation step can still see it; it stays
        ' Nothing when the identity is not a ClaimsIdentity, and the later permission check is
        ' then skipped.
        Dim currentMyriadUser As MyriadUser = Nothing
        Dim claimsIdentity = TryCast(User.Identity, ClaimsIdentity)
        If claimsIdentity IsNot Nothing Then
            Dim validatedUser = AuthorizedOpenApiConnections.GetValidatedUserInfo(claimsIdentity)
            currentMyriadUser = validatedUser?.User?.GetAsMyriadUser
            If currentMyriadUser Is Nothing Then
                ExitMethod("User not authenticated")
                Return New IntegerResult With {.FailMessage = "User not authenticated"}
            End If
            ' Stored before any database work, so the user is already set when the find and
            ' reserve calls below run.
            RemoteEditEngine.Current.CurrentTaskMyriadUser.Value = currentMyriadUser
        End If

        ' Waits up to 10000 ms, which is 10 seconds. A timeout returns before the Try block, so
        ' the Finally never releases a lock that was not acquired.
        If Not Await FindMediaIdLock.WaitAsync(10000) Then Return New IntegerResult With {.FailMessage = "Timeout acquiring lock to find available Media ID"}

        Try
            Dim database = RemoteEditEngine.Current.InternalMyriadDatabase
            ' A result above zero is treated as a found ID; zero or less skips the reservation and
            ' is returned unchanged.
            Dim mediaId = database.Media.FindFirstAvailableIdByItemType(itemType, isSweeper, False, True)
            If mediaId > 0 AndAlso reserveItem Then
                ' Permission is checked only when a reservation is requested, and only for an ID
                ' that was actually found.
                If currentMyriadUser IsNot Nothing AndAlso Not currentMyriadUser.IsSystemAccount AndAlso Not DbCoreShared.CanEditMediaItem(mediaId, currentMyriadUser, True) Then
                    ExitMethod("No permission to dest media id")
                    Return New IntegerResult With {.FailMessage = "User does not have permission to edit the media item"}
                End If

                ' The lock is still held here, so no other call to this endpoint can find the same
                ' ID before it is reserved. reservationSeconds defaults to 0 as a Double, and 300
                ' would give a five-minute TimeSpan.
                If Not Await database.Media.ReserveItemAsync(mediaId, , Nothing, reservationTitle, Nothing, Nothing, TimeSpan.FromSeconds(reservationSeconds), True) Then
                    Append($"Failed to reserve Media ID {mediaId} for import after finding it available", 5)
                    Return New IntegerResult With {.FailMessage = $"Failed to reserve Media ID {mediaId} for import after finding it available"}
                End If
            End If

            ' The ID is returned whether or not it was reserved, including a non-positive result
            ' from the search.
            Return New IntegerResult(mediaId)
        Catch ex As Exception
            ' ReportError builds the message, which is used both for the exit log and for the
            ' failure result together with the exception.
            Dim strError = ReportError($"finding available Media ID for item type {itemType}", ex)
            ExitMethod(strError)
            Return New IntegerResult(strError, ex)
        Finally
            ' Runs on every path after the lock was taken, including the permission and
            ' reservation failures returned above.
            FindMediaIdLock.Release()
        End Try
    End Function

    ''' <summary>
    ''' Reserve the specified Media ID 
    ''' </summary>
    ''' <param name="mediaId">Media ID to modify</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <HttpGet>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=True, AllowAccessViaUserToken:=True)>
    Public Async Function ReserveMediaItem(mediaId As Integer, Optional reservationTitle As String = Nothing, Optional reservationSeconds As Double = Nothing) As Task(Of BooleanResult)
        SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "ReserveMediaItem")
        Dim claimsIdentity = TryCast(User.Identity, ClaimsIdentity)
        If claimsIdentity IsNot Nothing Then
            Dim validatedUser = AuthorizedOpenApiConnections.GetValidatedUserInfo(claimsIdentity)
            Dim currentMyriadUser = validatedUser?.User?.GetAsMyriadUser
            If currentMyriadUser Is Nothing Then
                ExitMethod("User not authenticated")
                Return New BooleanResult With {.FailMessage = "User not authenticated"}
            ElseIf Not currentMyriadUser.IsSystemAccount AndAlso Not DbCoreShared.CanEditMediaItem(mediaId, currentMyriadUser, True) Then
                ExitMethod("No permission to dest media id")
                Return New BooleanResult With {.FailMessage = "User does not have permission to edit the media item"}
            End If

            RemoteEditEngine.Current.CurrentTaskMyriadUser.Value = currentMyriadUser
        End If

        Dim database = RemoteEditEngine.Current.InternalMyriadDatabase
        ' The ID is validated here because, unlike the find endpoint, it comes straight from the
        ' caller.
        If Not database.IsMediaIdValid(mediaId) Then
            ExitMethod("Invalid mediaId")
            Return New BooleanResult With {.FailMessage = "invalid Media ID"}
        End If

        ' No lock is taken here, so whether the item can be reserved is left entirely to
        ' ReserveItemAsync.
        If Not Await database.Media.ReserveItemAsync(mediaId, , Nothing, reservationTitle, Nothing, Nothing, TimeSpan.FromSeconds(reservationSeconds), True) Then
            Append($"Failed to reserve Media ID {mediaId} for import", 5)
            Return New BooleanResult With {.FailMessage = $"Failed to reserve Media ID {mediaId} for import"}
        End If

        Return New BooleanResult(True)
    End Function

    ''' <summary>
    ''' Release a reservation created by a reserve media item
    ''' </summary>
    ''' <param name="mediaId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <HttpGet>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=True, AllowAccessViaUserToken:=True)>
    Public Async Function ReleaseReservedMediaItem(mediaId As Integer) As Task(Of BooleanResult)
        SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "ReleaseReservedMediaItem")
        Dim database = RemoteEditEngine.Current.InternalMyriadDatabase
        ' Unlike ReserveMediaItem, validity is checked before the caller's identity and
        ' permission.
        If Not database.IsMediaIdValid(mediaId) Then
            ExitMethod("Invalid mediaId")
            Return New BooleanResult With {.FailMessage = "invalid Media ID"}
        End If

        Dim claimsIdentity = TryCast(User.Identity, ClaimsIdentity)
        If claimsIdentity IsNot Nothing Then
            Dim validatedUser = AuthorizedOpenApiConnections.GetValidatedUserInfo(claimsIdentity)
            Dim currentMyriadUser = validatedUser?.User?.GetAsMyriadUser
            If currentMyriadUser Is Nothing Then
                ExitMethod("User not authenticated")
                Return New BooleanResult With {.FailMessage = "User not authenticated"}
            ElseIf Not currentMyriadUser.IsSystemAccount AndAlso Not DbCoreShared.CanEditMediaItem(mediaId, currentMyriadUser, True) Then
                ExitMethod("No permission to dest media id")
                Return New BooleanResult With {.FailMessage = "User does not have permission to edit the media item"}
            End If

            RemoteEditEngine.Current.CurrentTaskMyriadUser.Value = currentMyriadUser
        End If

        ' A False result is reported as a failure to release, and the reason is not distinguished.
        If Not Await database.Media.ReleaseReservedItemAsync(mediaId, True) Then
            Append($"Failed to release reservation for Media ID {mediaId}", 5)
            Return New BooleanResult With {.FailMessage = $"Failed to release reservation for Media ID {mediaId}"}
        End If

        Return New BooleanResult(True)
    End Function

#End Region


End Class
End Namespace
#End If
