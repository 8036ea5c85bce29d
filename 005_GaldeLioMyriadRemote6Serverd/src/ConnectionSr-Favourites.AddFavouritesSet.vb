Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Core.Extensions
Imports System.IO

Partial Public Class ConnectionSr
  Inherits Hub(Of ICallbackSr)
  Implements IFavouritesSr

#Region "Methods added 2017"


  ''' <summary>
  ''' Creates a new, empty favourites set for the SignalR caller and saves it as an XML file,
  ''' returning success or a localised failure message in a BooleanResult. The caller's
  ''' RemoteConnection is found from the hub connection id and then checked in this order: logged
  ''' in, favourites loaded (loading them on demand), title present, and permission for the
  ''' requested set type. The file name comes from the sanitised title inside that set type's base
  ''' directory, and an existing file blocks creation. Any exception is logged and returned as a
  ''' failed result rather than thrown.
  ''' </summary>
  Public Async Function AddFavouritesSet(setType As DbCoreShared.FavouritesTypeEnum, title As String) As Task(Of BooleanResult) Implements IFavouritesSr.AddFavouritesSet
    ___BRDebug.EnterMethod2(DebugMode.Remote, "", "AddFavouritesSet", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Favourites.vb", 266)

    Try

      ' Per-client state is resolved from the SignalR connection id. Updating the received date
      ' keeps that connection's last-activity time current.
      Dim rc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      rc.UpdateMessageReceivedDate()

      If rc.DirectoryDatabase Is Nothing OrElse rc.MyriadUser?.DirectoryPermissions Is Nothing Then
        ___BRDebug.Append("Not logged in", DebugMode.Remote, DebugIndent.None)
        Return New BooleanResult(False, My.Resources.GeneralResources.NotLoggedInText)
      End If

      ' Favourites load on first use. Without them, the permission flags and base directories read
      ' below would not exist. A failed load passes its own message and exception back to the
      ' caller.
      If rc.Favourites Is Nothing Then
        Dim fi = Await rc.InitialiseFavouritesAsync()
        If fi Is Nothing Then
          ___BRDebug.Append("InitialiseFavouritesAsync returned nothing", DebugMode.Remote, DebugIndent.None)
          Return New BooleanResult(False, My.Resources.PlayoutStringResources.FailedToInitialiseFavouritesErrorText)
        ElseIf Not fi.Result Then
          ___BRDebug.Append("InitialiseFavouritesAsync returned false: " & fi.ToString, DebugMode.Remote, DebugIndent.None)
          Return New BooleanResult(fi.FailMessage, fi.Exception)
        End If
      End If

      ' The title is checked only after the favourites load, so a load failure is reported ahead
      ' of a blank title.
      If String.IsNullOrWhiteSpace(title) Then
        ___BRDebug.Append("Favourites Set Title was empty", DebugMode.Remote, DebugIndent.None)
        Return New BooleanResult(False, My.Resources.PlayoutStringResources.FavouritesSetTitleNotSpecifiedText)
      End If

      Dim favs As FavouritesModel = rc.Favourites
      Dim path As String
      Select Case setType

        Case DbCoreShared.FavouritesTypeEnum.PersonalSet
          If Not favs.CanEditPersonalSets Then
            ___BRDebug.Append("not allowed to edit Personal Sets", DebugMode.Remote, DebugIndent.None)
            Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotAllowedToEditPersonalSetsText)
          End If
          ' The set is stored as the sanitised title plus ".xml". Two titles that sanitise to the
          ' same name therefore collide at the existence check below.
          path = IO.Path.Combine(favs.PersonalSets.BaseDirectory, ___BRGeneral.SanitiseFilename(title, "") & ".xml")

        Case DbCoreShared.FavouritesTypeEnum.SharedSet
          If Not favs.CanEditSharedSets Then
            ___BRDebug.Append("not allowed to edit Shared Sets", DebugMode.Remote, DebugIndent.None)
            Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotAllowedToEditSharedSetsText)
          End If
          path = IO.Path.Combine(favs.SharedSets.BaseDirectory, ___BRGeneral.SanitiseFilename(title, "") & ".xml")

        ' Any set type other than personal or shared is refused.
        Case Else
          ___BRDebug.Append("not allowed", DebugMode.Remote, DebugIndent.None)
          Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotAllowedToEditThatSetTypeText)

      End Select

      If IO.File.Exists(path) Then
        ___BRDebug.Append($"Favourites filename already exists '{path}'", DebugMode.Remote, DebugIndent.None)
        Return New BooleanResult(False, My.Resources.MediaEngineResources.ThereIsAlreadyAFavouritesSetWithThatNameText)
      End If

      ' The title is read back from the file name, so the saved set carries the sanitised title
      ' rather than the raw one.
      Dim favs1 As FavouritesSet = New FavouritesSet(setType, Nothing, 0) With {.Title = IO.Path.GetFileNameWithoutExtension(path)}

      Dim fsr = favs1.SaveToFile(path)
      ___BRDebug.Append($"Save result: '{fsr?.ToString}'", DebugMode.Remote, DebugIndent.None)
      Return fsr

    Catch ex As Exception
      ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
      Return New BooleanResult(ex)
    Finally
      ' This runs on every return path, including the early failures, so entry and exit logs stay
      ' paired.
      ___BRDebug.ExitMethod2(DebugMode.Remote, "", "AddFavouritesSet", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Favourites.vb", 349)
    End Try

  End Function


#End Region

End Class
