' Writes one favourite slot in a named shared or personal favourites set for the caller's session.
' The session is looked up from the SignalR connection id. The method checks the login,
' initialises the favourites model on first use, checks edit rights and finds the set's file by
' its title. It then loads the set from that file, puts the media item in the given slot and saves
' the set back to the same file. Every failure comes back as a BooleanResult carrying a resource
' message, not as an exception.
Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.DbCoreShared
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.Myriad6.Common.Database6
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr

    ''' <summary>
    ''' Returns a BooleanResult in every case: the save result on success, a False result with a
    ''' message for each failed check, or the wrapped exception.
    ''' </summary>
    Public Async Function WriteFavouritesSetItem(setType As FavouritesTypeEnum, title As String, favouriteIndex As Integer, mediaId As Integer) As Task(Of BooleanResult) Implements IFavouritesSr.WriteFavouritesSetItem
        DebugEnterMethod()
        Try
            ' Refreshing the received date happens before the login check, so even a rejected call
            ' counts as activity on the session.
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()
            ' The user is treated as not logged in if there is no directory database, no user, or
            ' the user has no directory permissions.
            If connection.DirectoryDatabase Is Nothing OrElse connection.MyriadUser?.DirectoryPermissions Is Nothing Then
                DebugAppend("Not logged in")
                Return New BooleanResult(False, My.Resources.GeneralResources.NotLoggedInText)
            End If
            ' The favourites model is built lazily on first use and kept on the connection, so
            ' later calls skip this initialisation.
            If connection.Favourites Is Nothing Then
                Dim result = Await connection.InitialiseFavouritesAsync
                If result Is Nothing Then
                    DebugAppend("InitialiseFavouritesAsync returned nothing")
                    Return New BooleanResult(False, My.Resources.PlayoutStringResources.FailedToInitialiseFavouritesErrorText)
                End If
                ' Returns the initialisation's own failure message and exception rather than a
                ' generic message.
                If result.Result = False Then
                    DebugAppend($"InitialiseFavouritesAsync returned false: {result.ToString}")
                    Return New BooleanResult(result.FailMessage, result.Exception)
                End If
            End If
            ' A blank or whitespace-only title fails early, because sets are found only by title.
            If String.IsNullOrWhiteSpace(title) Then 
                DebugAppend("Favourites Set Title was empty")
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.FavouritesSetTitleNotSpecifiedText)
            End If
            Dim model = connection.Favourites
            Dim item As FavouritesSetListItem = Nothing
            ' The set type chooses both the permission flag and the list searched, and the first
            ' set whose title matches exactly is used.
            Select Case setType
                Case FavouritesTypeEnum.SharedSets
                    If model.CanEditSharedSets = False Then
                        DebugAppend("not allowed to edit Shared Sets")
                        Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotAllowedToEditSharedSetsText)
                    End If
                    item = model.SharedSets.Items.FirstOrDefault(Function(n) n.Title = title)
                    If item Is Nothing Then
                        DebugAppend($"Shared Set '{title}' not found")
                        Return New BooleanResult(False, String.Format(My.Resources.PlayoutStringResources.SharedSetValueCouldNotBeFoundText, title))
                    End If
                Case FavouritesTypeEnum.PersonalSets
                If model.CanEditPersonalSets = False Then
                        DebugAppend("not allowed to edit Personal Sets")
                        Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotAllowedToEditPersonalSetsText)
                    End If
                    item = model.PersonalSets.Items.FirstOrDefault(Function(n) n.Title = title)
                    If item Is Nothing Then
                        DebugAppend($"Personal Set '{title}' not found")
                        Return New BooleanResult(False, String.Format(My.Resources.PlayoutStringResources.PersonalSetValueCouldNotBeFoundText, title))
                    End If
                ' Any set type other than shared or personal is refused.
                Case Else
                    DebugAppend("not allowed")
                    Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotAllowedToEditThatSetTypeText)
            End Select
            ' A matching set with no file name is reported as not found, because there is nothing
            ' to load or save.
            If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.Filename) Then
                DebugAppend($"Favourites Set '{title}' not found")
                Return New BooleanResult(False, String.Format(My.Resources.FavouritesResources.FavouritesSetValueNotFoundErrorText, title))
            End If
            ' The station id goes through Max with 0 before use, so a negative station id such as
            ' -1 becomes 0.
            Dim [set] = New FavouritesSet(setType, connection.MyriadDatabase, Max(connection.StationId, 0))
            Dim loaded = Await [set].LoadFromFileAsync(item.Filename)
            ' A failed load stops the call before any change is made.
            If loaded?.Result = False Then
                DebugAppend($"Favourites Set '{title}' could not be loaded")
                Return New BooleanResult(False, String.Format(My.Resources.FavouritesResources.FavouritesSetValueCouldNotBeLoadedText, title))
            End If
            ' A media id of 0 or below sends Nothing to SetFavourite and skips the database read.
            Dim mediaItem As MediaItem = If(mediaId <= 0, Nothing, connection.MyriadDatabase.Media.ReadItem(mediaId, Max(connection.StationId, 0)))
            [set].SetFavourite(favouriteIndex, mediaItem)
            ' The set is saved to the file name it holds after loading, which is the file it was
            ' read from.
            Dim result2 = [set].SaveToFile([set].Filename)
            DebugAppend($"result: {result2.ToString}")
            Return result2
        Catch ex As Exception
            ReportError(My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New BooleanResult(ex)
        Finally
            DebugExitMethod()
        End Try
    End Function

End Class
