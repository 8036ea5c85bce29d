Imports System.Net, System.Net.Http, GaldeLio.Common6, GaldeLio.MyriadDatabaseCore6, GaldeLio.MyriadDatabaseCore6.OCP, GaldeLio.MyriadCore6.Ocp, GaldeLio.MyriadOCP6d.OCP, System.Web.Http, GaldeLio.MyriadOCP6d.Outputs
Imports Newtonsoft.Json

Namespace Connections.Api
    '''<summary>Accesses information from the Station level</summary>
    Public Class StationController
        Inherits ApiController

        ''' <summary>
        ''' Looks up the station first and answers 404 if it is missing; when the station has no
        ''' current item, the result is returned with all its fields left at their defaults rather
        ''' than as an error.
        ''' </summary>
        <HttpGet>
        <Route("NowPlaying")>
        Public Function NowPlaying(stationId As Integer) As NowPlayingResult
            Dim station = GetStationByID(stationId)
            If station Is Nothing Then Throw New HttpResponseException(HttpStatusCode.NotFound)

            Dim returnValue As New NowPlayingResult
            Dim currentItem = station.CurrentItem
            If currentItem IsNot Nothing Then
                With currentItem
                    returnValue.ItemType = CStr(.EffectiveItemType)
                    returnValue.ItemTitle = .ItemTitle
                    ' Artists holds each artist name separately, while ArtistNames takes the
                    ' item's combined subtitle text, so a caller gets both forms of the same
                    ' information.
                    returnValue.Artists = (From a In .Artists Select a.ArtistName).ToList
                    returnValue.ArtistNames = .ItemSubTitle
                    returnValue.MediaId = .MediaId
                    returnValue.EstimatedStartTimeUtc = .EstimatedStartDateTimeUtc
                    returnValue.EstimatedDuration = .EffectiveMainLength
                End With
            End If

            Return returnValue
        End Function

        ''' <summary>
        ''' allItems selects between the station's full previous and next item lists and just the
        ''' single adjacent item on each side; the show, social, notification and status fields are
        ''' copied the same way in both modes.
        ''' </summary>
        <HttpGet>
        <Route("GetCurrentInfo")>
        Public Function GetCurrentInfo(stationId As Integer, allItems As Boolean) As OcpCurrentInfo
            Const methodName As String = "GetCurrentInfo"
            ___BRDebug.EnterMethod2(DebugMode.Detail, "", methodName)

            Dim station = GetStationByID(stationId)
            If station Is Nothing Then
                ' The not-found path writes its own exit log before throwing, because the exit
                ' call further down is only reached on success.
                ___BRDebug.ExitMethod2(DebugMode.Detail, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText, methodName)
                '404
                Throw New HttpResponseException(HttpStatusCode.NotFound)
            End If

            Dim returnValue As New OcpCurrentInfo() With {
                .ShowInfo = station.ShowInfo,
                .ShowPresenters = station.ShowPresenters,
                .PreviousItems = New List(Of LogItem),
                .NextItems = New List(Of LogItem),
                .LastSocialReference = station.LastSocialReference,
                .LastFacebookPost = station.LastFacebookPost,
                .FacebookStatus = station.FacebookStatus,
                .LastTwitterPost = station.LastTwitterPost,
                .TwitterStatus = station.TwitterStatus,
                .LastBlueskyPost = station.LastBlueskyPost,
                .BlueskyStatus = station.BlueskyStatus,
                .AppNotificationStatus = station.AppNotificationStatus,
                .LastAppNotificationMessage = station.LastAppNotificationMessage,
                .RunningStatus = station.Status,
                .TravelFlagIsActive = station.TravelFlagIsActive
            }

            'strip the API key from the Controller, so it cannot be passed back
            Dim controller = JsonConvert.DeserializeObject(Of LocationInfo)(JsonConvert.SerializeObject(station.Controller))
            ' The JSON round trip builds a separate LocationInfo, so clearing APIKeys here changes
            ' only the copy that is sent back and leaves station.Controller untouched.
            If controller IsNot Nothing Then controller.APIKeys = Nothing

            returnValue.Controller = controller

            If allItems Then
                Dim previousItemList = station.GetPreviousItems
                If previousItemList IsNot Nothing Then
                    For Each previousItem In previousItemList
                        Dim portableItem As New LogItem
                        ' A null entry in the list still produces a LogItem, because the
                        ' null-conditional passes Nothing to SetXml, so PreviousItems keeps one
                        ' entry per source entry.
                        portableItem.SetXml(previousItem?.BaseXml)
                        returnValue.PreviousItems.Add(portableItem)
                    Next
                End If
            Else
                ' In single-item mode exactly one LogItem is always added, even when
                ' FirstPreviousItem is Nothing; the same applies to the next item below.
                Dim portableItem As New LogItem
                portableItem.SetXml(station.FirstPreviousItem?.BaseXml)
                returnValue.PreviousItems.Add(portableItem)
            End If

            ' Unlike the previous and next lists, CurrentItem stays Nothing when the station has
            ' no current item.
            If station.CurrentItem IsNot Nothing Then
                returnValue.CurrentItem = New LogItem
                returnValue.CurrentItem.SetXml(station.CurrentItem.BaseXml)
            End If

            If allItems Then
                Dim nextItemList = station.GetNextItems
                If nextItemList IsNot Nothing Then
                    For Each nextItem In nextItemList
                        Dim portableItem As New LogItem
                        portableItem.SetXml(nextItem?.BaseXml)
                        returnValue.NextItems.Add(portableItem)
                    Next
                End If
            Else
                Dim portableItem As New LogItem()
                portableItem.SetXml(station.FirstNextItem?.BaseXml)
                returnValue.NextItems.Add(portableItem)
            End If

            'outputStatus
            returnValue.OutputStatuses = New List(Of OcpOutputStatus)

            ' ToList enumerates a copy of the station's outputs, so the loop works over a snapshot
            ' of that collection.
            For Each o In station.Outputs.ToList
                Dim newStatus As New OcpOutputStatus() With {
                    .Reference = o.Reference,
                    .OutputType = o.OutputType,
                    .Status = o.Status,
                    .Destination = o.DestinationText
                }
                returnValue.OutputStatuses.Add(newStatus)
            Next

            ___BRDebug.ExitMethod2(DebugMode.Detail, "", methodName)
            Return returnValue
        End Function

        ''' <summary>
        ''' A null str is replaced by an empty string before decoding, and the decoder's output is
        ''' returned unchanged; the station is passed in as the decoding context.
        ''' </summary>
        <HttpPost>
        <Route("ProcessString")>
        Public Function ProcessString(stationId As Integer, stringEncoding As OcpStringEncodingEnum, str As String) As String
            Dim station = GetStationByID(stationId)
            If station Is Nothing Then Throw New HttpResponseException(HttpStatusCode.NotFound)

            If str Is Nothing Then str = ""

            Return Formats.OcpTagDecoder.OcpProcessString(str, station,, stringEncoding:=stringEncoding)
        End Function

        ''' <summary>
        ''' Matches StationReference ignoring case and returns every station that matches, or an
        ''' empty list if none does.
        ''' </summary>
        Private Function GetStationsByReference(extReference As String) As List(Of OCPStation)
            Return (From s In OcpEngine.Current.OCPStations
                    Where String.Equals(s.Settings.StationReference, extReference, StringComparison.InvariantCultureIgnoreCase)).ToList
        End Function

        ''' <summary>
        ''' The IDs are compared as their string forms, which gives the same result as comparing the
        ''' integers; the first match or Nothing is returned, and each endpoint turns Nothing into a
        ''' 404.
        ''' </summary>
        Private Function GetStationByID(stationId As Integer) As OCPStation
            Return (From s In OcpEngine.Current.OCPStations
                    Where String.Equals(CStr(s.StationId), CStr(stationId), StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault
        End Function

        ''' <summary>
        ''' forceUpdate maps to ForceUpdateModeEnum.Initialising and otherwise to Off; True is
        ''' returned only after the station's output update has finished, since any exception
        ''' propagates instead.
        ''' </summary>
        <HttpPost>
        Public Async Function UpdateOutputs(stationId As Integer, forceUpdate As Boolean) As Task(Of Boolean)
            Dim station = GetStationByID(stationId)
            If station Is Nothing Then
                ___BRDebug.Append2(DebugMode.Detail, $"Station ID {stationId} not found")
                '404
                Throw New HttpResponseException(HttpStatusCode.NotFound)
            End If

            Await station.UpdateOutputsAsync(If(forceUpdate, ForceUpdateModeEnum.Initialising, ForceUpdateModeEnum.Off))

            Return True
        End Function

    End Class
End Namespace
