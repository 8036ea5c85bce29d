Imports System.ComponentModel.DataAnnotations
Imports System.Web.Http
Imports GaldeLio.Common6.DataModels
Imports GaldeLio.MyriadCore6.CoreClasses
Imports GaldeLio.MyriadCore6.Ocp.Item
Imports Newtonsoft.Json

Namespace Connections.Api


''' <summary>
''' Returned by PlaylistController or ScheduleController 'NowPlaying' webmethods.
''' </summary>
Public Class NowPlayingResult

    ''' <summary>
    ''' ShortCode name of the ItemType
    ''' </summary>
    ''' <returns></returns>
    Public Property ItemType As String

    ''' <summary>
    ''' Usually the title of the Item. For multi-track ItemTypes such as Playlists/Schedules ItemTitle may be the name of the 
    ''' Playlist/Schedule
    ''' </summary>
    ''' <returns></returns>
    Public Property ItemTitle As String

    ''' <summary>
    ''' List of artists for simple single-track ItemTypes. Otherwise nothing.
    ''' </summary>
    ''' <returns></returns>
    Public Property Artists As List(Of String)

    ''' <summary>
    ''' concatenated string of artists.
    ''' </summary>
    ''' <returns></returns>
    Public Property ArtistNames As String


    ''' <summary>
    ''' Usually an ID of a MediaCart - the 'current' MediaCart for Playlists/Schedules.This deliberatly given 
    ''' ni place of the MediaId to prevent problems with immediate REST calls to get 
    ''' </summary>
    ''' <returns></returns>
    Public Property MediaId As Integer

    ''' <summary>
    ''' NowPlaying expected or (depending on ItemType or state) current time when item begins. Deliberately given 
    ''' as a string to (prevent potential timezone problems during REST calls).
    ''' </summary>
    ''' <returns></returns>
    Public Property EstimatedStartTimeUtc As String


    ''' <summary>
    ''' Estimated duration of NowPlaying. May be a very 'long' duration with ItemTypes such as Playlists/Schedules that are
    ''' 'looping'
    ''' </summary>
    ''' <returns></returns>
    Public Property EstimatedDuration As TimeSpan

End Class

End Namespace
