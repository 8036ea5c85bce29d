' Serves an HTTP GET that reads a complete media item from the Myriad database and returns it as
' an updatable item built with the station attributes. The caller can name the item by numeric id
' or, with the id left at zero, by external reference; if neither resolves or the read yields no
' item, the outcome goes back inside the ObjectResult.
Option Explicit On
Option Infer Off

Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.Connections.Controllers
Imports System.Net.Http
Imports System.Web.Http

Namespace Connections.Api

  Partial Public Class MediaController
    Inherits ApiController

    <HttpGet(), Authorize(), AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
    Public Async Function ReadUpdatableMediaItem(Optional mediaId As Integer = 0, Optional extRef As String = Nothing) As Task(Of ObjectResult(Of UpdatableMediaItem))

      ' Counts every call under the RESTCount metric, before any input is checked.
      SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "ReadUpdatableMediaItem")

      Dim tMyriadDatabase As MyriadDatabase = RemoteEditEngine.Current.InternalMyriadDatabase

      ' A non-zero mediaId always takes precedence, so extRef is looked up only when no id was
      ' given.
      If mediaId = 0 AndAlso extRef > "" Then mediaId = tMyriadDatabase.Media.FindMediaIdByExternalReference(extRef, True)

      ' Reached when no id was supplied and either no reference was given or its lookup returned
      ' zero.
      If mediaId = 0 Then Return New ObjectResult(Of UpdatableMediaItem)() With {.FailMessage = PlayoutStringResources.NoMediaIdSuppliedOrExternalReferenceCouldNotBeResolvedText}
      Dim tMediaItemResult As ObjectResult(Of MyriadMediaEngineCore6.MediaItem) = Await tMyriadDatabase.Media.ReadEntireItemAsync(mediaId)
      Dim tMediaItem As MyriadMediaEngineCore6.MediaItem = tMediaItemResult?.Result
      ' Passes the read's own result on as a ResultBase, so whatever status it carried reaches the
      ' caller.
      If tMediaItem Is Nothing Then Return New ObjectResult(Of UpdatableMediaItem)(CType(tMediaItemResult, ResultBase))

      Dim tUpdatableMediaItem As New UpdatableMediaItem(tMediaItem, tMyriadDatabase.StationsAttributes)
      Return New ObjectResult(Of UpdatableMediaItem)(tUpdatableMediaItem)

    End Function

  End Class

End Namespace
